Imports System.Reflection

Public Class classsoftware
    Public appcode, bioscode As String
    Public apprevno, biosrevno As Integer
    Public Sub New()
        'set application code from assembly attributes
        Dim curver As Version = Assembly.GetExecutingAssembly.GetName.Version
        Dim appname As String = Assembly.GetExecutingAssembly.GetName.Name
        appcode = appname & "-" & curver.Major.ToString("00")
        apprevno = curver.Revision

        ' The BIOS fields are fixed here, not read from the assembly.
        bioscode = "xx-xxx-xx"
        biosrevno = 0
    End Sub
End Class
