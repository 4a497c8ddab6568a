Imports System.IO

''' <summary>
''' Where the data-file update script is found: a pending UpdateScript.sql in the program's
''' Database\UpdateScript folder, which DbUpdateVm runs and then keeps there under a time-stamped name.
''' </summary>
Public Class ConstantString

    ''' <summary>
    ''' The script folder, ending with a separator.
    ''' </summary>
    Public Shared ReadOnly UpdateScriptFilePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Database", "UpdateScript") & Path.DirectorySeparatorChar

    Public Const UpdateScriptFileName As String = "UpdateScript.sql"

End Class
