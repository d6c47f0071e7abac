// Stand-in for the NetSparkleUpdater framework (see SparkleUpdater.cs): signature checking,
// where the updater keeps its state, and the version of the running program.
using System;
using System.IO;
using System.Reflection;
using System.Security.Cryptography;
using Microsoft.Win32;
using NetSparkleUpdater.Enums;
using NetSparkleUpdater.Interfaces;

namespace NetSparkleUpdater.SignatureVerifiers
{
    /// <summary>
    /// Checks DSA (SHA-1) signatures against a public key (XML), given as text or as a file beside the
    /// program. In Strict mode a file is refused when there is no key or no valid signature.
    /// </summary>
    public class DSAChecker : ISignatureVerifier
    {
        private readonly SecurityMode _mode;
        private readonly string _publicKey;

        public DSAChecker(SecurityMode mode, string publicKey, string publicKeyFile)
        {
            _mode = mode;
            _publicKey = publicKey;
            if (string.IsNullOrEmpty(_publicKey) && !string.IsNullOrEmpty(publicKeyFile))
            {
                var path = Path.IsPathRooted(publicKeyFile) ? publicKeyFile : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, publicKeyFile);
                if (File.Exists(path)) _publicKey = File.ReadAllText(path);
            }
        }

        public bool VerifySignature(string signature, byte[] data)
        {
            if (string.IsNullOrEmpty(_publicKey) || string.IsNullOrEmpty(signature)) return _mode != SecurityMode.Strict;
            try
            {
                using (var dsa = new DSACryptoServiceProvider())
                {
                    dsa.FromXmlString(_publicKey);
                    return dsa.VerifyData(data, Convert.FromBase64String(signature));
                }
            }
            catch (Exception ex) when (ex is CryptographicException || ex is FormatException)
            {
                return false;
            }
        }
    }
}

namespace NetSparkleUpdater.AssemblyAccessors
{
    /// <summary>Reads the version of an assembly file (the entry assembly when the path is null).</summary>
    public class AssemblyReflectionAccessor : IAssemblyAccessor
    {
        private readonly Assembly _assembly;

        public AssemblyReflectionAccessor(string assemblyPath)
        {
            _assembly = string.IsNullOrEmpty(assemblyPath)
                ? Assembly.GetEntryAssembly() ?? Assembly.GetCallingAssembly()
                : Assembly.LoadFrom(assemblyPath);
        }

        public string AssemblyVersion => _assembly.GetName().Version.ToString();
    }
}

namespace NetSparkleUpdater.Configurations
{
    /// <summary>The updater's state: the installed version, and where it records when the feed was last checked.</summary>
    public abstract class Configuration
    {
        protected Configuration(IAssemblyAccessor accessor)
        {
            AssemblyAccessor = accessor;
        }

        public IAssemblyAccessor AssemblyAccessor { get; }
        public Version InstalledVersion => new Version(AssemblyAccessor.AssemblyVersion);

        public abstract void RecordCheck(DateTime utcTime);
    }

    /// <summary>Keeps the state in the registry, under HKCU at BuildRegistryPath().</summary>
    public abstract class RegistryConfiguration : Configuration
    {
        protected RegistryConfiguration(IAssemblyAccessor accessor) : base(accessor)
        {
        }

        public abstract string BuildRegistryPath();

        public override void RecordCheck(DateTime utcTime)
        {
            try
            {
                using (var key = Registry.CurrentUser.CreateSubKey(BuildRegistryPath()))
                    key.SetValue("LastCheckTime", utcTime.ToString("o"));
            }
            catch (Exception ex) when (ex is System.Security.SecurityException || ex is UnauthorizedAccessException || ex is IOException)
            {
            }
        }
    }
}
