Imports System.IO

''' <summary>
''' A folder of profiles made in a temporary folder, on which the built program is started with mono
''' the way its users start it: HOME in the current user's profile, USER its name, MONO_IOMAP=all.
''' </summary>
Public Class ProfileTree
    Implements IDisposable

    Public Const CurrentUser As String = "current"
    ' USER for the run; a profile folder's name need not be its user's name.
    Public UserName As String = CurrentUser
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "Users")

    Public Sub New()
        Directory.CreateDirectory(DataFolder(CurrentUser))
    End Sub

    ' Under Mono the folder that Main joins to every profile is $HOME/.local/share.
    Public Function DataFolder(ByVal user As String) As String
        Return Path.Combine(Root, user, ".local", "share")
    End Function

    Public Function SettingsFolder(ByVal user As String) As String
        Return Path.Combine(DataFolder(user), "Airlink Express")
    End Function

    ' Writes fskportsettings.xml into the user's settings folder, or into a folder below it.
    Public Function AddSettings(ByVal user As String, ByVal xml As String, Optional ByVal subFolder As String = "") As String
        Dim folder As String = Path.Combine(SettingsFolder(user), subFolder)
        Directory.CreateDirectory(folder)
        Dim settingsFile As String = Path.Combine(folder, "fskportsettings.xml")
        File.WriteAllText(settingsFile, xml)
        Return settingsFile
    End Function

    ' The first row of a settings file, each value as text.
    Public Shared Function Values(ByVal settingsFile As String) As String()
        Dim ds As New DataSet
        ds.ReadXml(settingsFile)
        Return ds.Tables(0).Rows(0).ItemArray.Select(Function(v) v.ToString).ToArray
    End Function

    Public Function Run(ByVal ParamArray args() As String) As Integer
        Dim exe As String = GetType(FSKPortSettingsXML).Assembly.Location
        Dim start As New ProcessStartInfo("mono", """" + exe + """ " + String.Join(" ", args)) With {.UseShellExecute = False}
        start.EnvironmentVariables("HOME") = Path.Combine(Root, CurrentUser)
        start.EnvironmentVariables("USER") = UserName
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables.Remove("XDG_DATA_HOME")
        Using program As Process = Process.Start(start)
            program.WaitForExit()
            Return program.ExitCode
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Path.GetDirectoryName(Root), True)
    End Sub
End Class
