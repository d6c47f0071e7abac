Option Strict On
Option Explicit On

Partial Public Class TestsActionsWindow
    Inherits Global.System.Windows.Window
    
    '''<summary>
    '''ThisWindow control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents ThisWindow As Global.GaldeLio.BootStuff6.TestsActionsWindow
    
    '''<summary>
    '''PrimaryTestsControl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents PrimaryTestsControl As Global.GaldeLio.BootStuff6.BootTestsControl
    
    '''<summary>
    '''AlternateTestsControl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents AlternateTestsControl As Global.GaldeLio.BootStuff6.BootTestsControl
    
    '''<summary>
    '''OkButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents OkButton As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''CancelButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents CancelButton As Global.System.Windows.Controls.Button
End Class
