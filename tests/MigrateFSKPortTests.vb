Imports System.IO
Imports Xunit

''' <summary>
''' Each test builds profiles in its own temporary tree, runs the program or the settings class on
''' them, then checks the files it left; xUnit makes a fresh instance per test, so no state carries
''' between tests.
''' </summary>
Public Class MigrateFSKPortTests
    Implements IDisposable

    Private ReadOnly tree As New ProfileTree

    ''' <summary>
    ''' Builds a one-row Port document in which only the port name, InvertPTT and SoftFSK vary;
    ''' Values reads columns back in this element order: name, number, FSK, PTT, InvertFSK,
    ''' InvertPTT, SoftFSK.
    ''' </summary>
    Private Shared Function Settings(ByVal name As String, ByVal invertPTT As String, ByVal softFSK As String) As String
        Return <NewDataSet><Port><comportName><%= name %></comportName><comportNumber>3</comportNumber><FSKSignal>2</FSKSignal><PTTSignal>0</PTTSignal><InvertFSK>True</InvertFSK><InvertPTT><%= invertPTT %></InvertPTT><SoftFSK><%= softFSK %></SoftFSK></Port></NewDataSet>.ToString
    End Function

    <Fact>
    Public Sub OtherProfileIsBackedUpAndRewrittenWithDefaultsForBadValues()
        ' InvertPTT "maybe" can't be read as a Boolean, so the rewritten file must hold False for
        ' it.
        Dim original As String = Settings("COM3", "maybe", "False")
        Dim settingsFile As String = tree.AddSettings("bob", original)
        ' An Old backup already exists for bob with different values, and the run must overwrite
        ' it with bob's original text.
        Dim backup As String = tree.AddSettings("bob", Settings("COM9", "True", "True"), "Old")
        ' Dave's file has no SoftFSK element; the expected rewrite below shows that a missing
        ' SoftFSK becomes True.
        Dim olderFile As String = tree.AddSettings("dave", Settings("COM4", "True", "False").Replace("<SoftFSK>False</SoftFSK>", ""))
        ' USER differs in case from the "current" folder name, so the run can't tie the folders to
        ' this account by name.
        tree.UserName = "Current"

        Assert.Equal(0, tree.Run("carol"))

        Assert.Equal(original, File.ReadAllText(backup))
        Assert.Equal({"COM3", "3", "2", "0", "True", "False", "False"}, ProfileTree.Values(settingsFile))
        Assert.Equal({"COM4", "3", "2", "0", "True", "True", "True"}, ProfileTree.Values(olderFile))
        Assert.Contains("<xs:schema", File.ReadAllText(settingsFile))
    End Sub

    <Fact>
    Public Sub NamedAccountTakesItsBackupsValuesWithoutANewBackup()
        ' Carol is the account named on the command line, so her current values are replaced from
        ' her Old backup rather than converted.
        Dim settingsFile As String = tree.AddSettings("carol", Settings("COM1", "False", "False"))
        Dim oldSettings As String = <NewDataSet><Port><comportName>COM7</comportName><comportNumber>7</comportNumber><FSKSignal>1</FSKSignal><PTTSignal>0</PTTSignal><InvertFSK>False</InvertFSK><InvertPTT>True</InvertPTT></Port></NewDataSet>.ToString
        Dim backup As String = tree.AddSettings("carol", oldSettings, "Old")

        Assert.Equal(0, tree.Run("carol"))

        ' The backup had no SoftFSK, so it comes out True, the same as dave's in the first test.
        Assert.Equal({"COM7", "7", "1", "0", "False", "True", "True"}, ProfileTree.Values(settingsFile))
        Assert.Contains("<xs:schema", File.ReadAllText(settingsFile))
        Assert.Equal(oldSettings, File.ReadAllText(backup))
    End Sub

    <Fact>
    Public Sub ProfilesWithoutUsableSettingsAreSkippedAndTheRestConverted()
        ' Covers three skip cases: a settings folder with no file, a file that isn't XML, and a
        ' data folder with no settings folder; the run must still exit with 0.
        Directory.CreateDirectory(tree.SettingsFolder("empty"))
        Dim broken As String = tree.AddSettings("broken", "not xml")
        Directory.CreateDirectory(tree.DataFolder("none"))
        Dim settingsFile As String = tree.AddSettings("bob", Settings("COM3", "True", "False"))

        Assert.Equal(0, tree.Run("carol"))

        Assert.Equal("not xml", File.ReadAllText(broken))
        Assert.False(Directory.Exists(tree.SettingsFolder("none")))
        Assert.Contains("<xs:schema", File.ReadAllText(settingsFile))
    End Sub

    <Fact>
    Public Sub WithoutAnAccountTheProgramFailsBeforeTouchingAProfile()
        Dim original As String = Settings("COM3", "True", "False")
        Dim settingsFile As String = tree.AddSettings("bob", original)

        ' With no account argument the exit code is nonzero and neither the settings file nor an
        ' Old backup folder may change.
        Assert.NotEqual(0, tree.Run())

        Assert.Equal(original, File.ReadAllText(settingsFile))
        Assert.False(Directory.Exists(Path.Combine(tree.SettingsFolder("bob"), "Old")))
    End Sub

    <Fact>
    Public Sub SavedValuesAreReadBackWithTheSchema()
        Dim settingsFile As String = tree.AddSettings("bob", Settings("COM3", "True", "False"))
        Dim portSettings As New FSKPortSettingsXML(tree.SettingsFolder("bob"))
        portSettings.ComPortName = "COM5"
        portSettings.ComPortNumber = "5"
        portSettings.FSKSignal = 1
        portSettings.PTTSignal = 2
        portSettings.FSKInvert = False
        portSettings.PTTInvert = False
        portSettings.SoftFSK = True
        portSettings.Save()

        Dim reread As New FSKPortSettingsXML(tree.SettingsFolder("bob"))
        Assert.Equal({"COM5", "5", "1", "2", "False", "False", "True"}, {reread.ComPortName, reread.ComPortNumber, reread.FSKSignal.ToString, reread.PTTSignal.ToString, reread.FSKInvert.ToString, reread.PTTInvert.ToString, reread.SoftFSK.ToString})
        Assert.Contains("<xs:schema", File.ReadAllText(settingsFile))
    End Sub

    <Fact>
    Public Sub MissingOrUnconvertibleValuesFallBackToTheirDefaults()
        ' Port name and number are missing; "two", "high" and "yes" can't be converted, so they
        ' fall back to None, 0, 0, 1 and False.
        tree.AddSettings("bob", <NewDataSet><Port><FSKSignal>two</FSKSignal><PTTSignal>high</PTTSignal><InvertFSK>yes</InvertFSK></Port></NewDataSet>.ToString)

        Dim portSettings As New FSKPortSettingsXML(tree.SettingsFolder("bob"))

        Assert.Equal({"None", "0", "0", "1", "False"}, {portSettings.ComPortName, portSettings.ComPortNumber, portSettings.FSKSignal.ToString, portSettings.PTTSignal.ToString, portSettings.FSKInvert.ToString})
    End Sub

    ''' <summary>
    ''' Deletes the whole temporary tree for this test instance.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        tree.Dispose()
    End Sub
End Class
