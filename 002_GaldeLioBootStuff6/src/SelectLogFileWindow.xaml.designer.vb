Option Strict On
Option Explicit On


Partial Public Class SelectLogFileWindow
    Inherits Global.System.Windows.Window
    
    '''<summary>
    '''FileCombo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents FileCombo As Global.Telerik.Windows.Controls.RadComboBox
    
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
