' Rewrites the fskportsettings.xml file kept under an "Airlink Express" folder in each user
' profile's local application data. Main walks every folder beside the current profile and calls
' ConvertFSKPortSettings for each one. For every profile except the one named in args(0), it first
' copies the file into an Old subfolder. ConvertFSKPortSettings loads the current file through
' FSKPortSettingsXML, takes the values from Old when a copy exists there, and saves, so the
' written file holds every setting column. A failure for one profile is caught in Main, and that
' profile is skipped.
Imports System.IO
Public Class FSKPortSettingsXML

    Private comPort_XMLPath As String
    Private comPort_ds As System.Data.DataSet
    Private comPort_dr As System.Data.DataRow

    Private m_comportName As String = ""
    Public Property ComPortName() As String
        Get
            Return m_comportName
        End Get
        Set(ByVal value As String)
            m_comportName = value
        End Set
    End Property

    Private m_comportNumber As String = ""
    Public Property ComPortNumber() As String
        Get
            Return m_comportNumber
        End Get
        Set(ByVal value As String)
            m_comportNumber = value
        End Set
    End Property

    Private m_fskSignal As Integer = 0
    Public Property FSKSignal() As Integer
        Get
            Return m_fskSignal
        End Get
        Set(ByVal value As Integer)
            m_fskSignal = value
        End Set
    End Property

    Private m_pttSignal As Integer = 1
    Public Property PTTSignal() As Integer
        Get
            Return m_pttSignal
        End Get
        Set(ByVal value As Integer)
            m_pttSignal = value
        End Set
    End Property

    Private m_fskInvert As Boolean = False
    Public Property FSKInvert() As Boolean
        Get
            Return m_fskInvert
        End Get
        Set(ByVal value As Boolean)
            m_fskInvert = value
        End Set
    End Property

    Private m_pttInvert As Boolean = False
    Public Property PTTInvert() As Boolean
        Get
            Return m_pttInvert
        End Get
        Set(ByVal value As Boolean)
            m_pttInvert = value
        End Set
    End Property


    Private m_SoftFSK As Boolean = True
    Public Property SoftFSK() As Boolean
        Get
            Return m_SoftFSK
        End Get
        Set(ByVal value As Boolean)
            m_SoftFSK = value
        End Set
    End Property

    ''' <summary>
    ''' Must follow a successful New, which loaded the data set and its first row. Values are
    ''' written as text, with booleans as True or False, and the schema is written into the same
    ''' file along with the row.
    ''' </summary>
    Public Sub Save()
        ' An older file may lack a column; it is added so every value is saved.
        For Each column As String In {"comportName", "comportNumber", "FSKSignal", "PTTSignal", "InvertFSK", "InvertPTT", "SoftFSK"}
            If Not comPort_ds.Tables(0).Columns.Contains(column) Then comPort_ds.Tables(0).Columns.Add(column)
        Next
        comPort_ds.Tables(0).Rows(0).Item("comportName") = m_comportName
        comPort_ds.Tables(0).Rows(0).Item("comportNumber") = m_comportNumber
        comPort_ds.Tables(0).Rows(0).Item("FSKSignal") = m_fskSignal.ToString
        comPort_ds.Tables(0).Rows(0).Item("PTTSignal") = m_pttSignal.ToString
        comPort_ds.Tables(0).Rows(0).Item("InvertFSK") = m_fskInvert.ToString
        comPort_ds.Tables(0).Rows(0).Item("InvertPTT") = m_pttInvert.ToString
        comPort_ds.Tables(0).Rows(0).Item("SoftFSK") = m_SoftFSK.ToString
        comPort_ds.WriteXml(comPort_XMLPath, Data.XmlWriteMode.WriteSchema)

    End Sub

    Public Sub New(ByVal xmlpath As String)
        ' xmlpath is a folder without a trailing backslash; the file name is appended to it.
        comPort_XMLPath = xmlpath + "\fskportsettings.xml"
        comPort_ds = New DataSet
        ' ReadXml fails if the file is missing, and Tables(0).Rows(0) fails if the file holds no
        ' row. Neither is caught here, so the exception reaches the caller.
        comPort_ds.ReadXml(comPort_XMLPath)

        comPort_dr = comPort_ds.Tables(0).Rows(0)
        ' Each field is read in its own Try, so a missing column or an unconvertible value falls
        ' back to a fixed default and leaves the other fields intact.
        Try
            m_comportName = comPort_dr("comportName").ToString
        Catch ex As Exception
            m_comportName = "None"
        End Try

        Try
            m_comportNumber = comPort_dr("comportNumber").ToString
        Catch ex As Exception
            m_comportNumber = "0"
        End Try

        Try
            ' The cell is an object, usually text from the XML, converted to Integer on
            ' assignment. So "2" gives 2, while text such as "x" throws and gives 0.
            m_fskSignal = comPort_dr("FSKSignal")
        Catch ex As Exception
            m_fskSignal = 0
        End Try

        Try
            m_pttSignal = comPort_dr("PTTSignal")
        Catch ex As Exception
            m_pttSignal = 1
        End Try

        Try
            m_fskInvert = comPort_dr("InvertFSK")
        Catch ex As Exception
            m_fskInvert = False
        End Try

        Try
            m_pttInvert = comPort_dr("InvertPTT")
        Catch ex As Exception
            m_pttInvert = False
        End Try

        Try
            m_SoftFSK = comPort_dr("SoftFSK")
        Catch ex As Exception
            m_SoftFSK = True
        End Try
    End Sub

End Class
Module MainModule

  Public Sub Main(ByVal args() As String)
    ' The first argument names the profile folder that is converted without a new backup. Running
    ' with no arguments throws before any folder is touched.
    Dim softAccount As String = args(0)
    Dim localAppData As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
    ' Splits the local application data path at the current user's profile folder, e.g.
    ' C:\Users\name\AppData\Local gives C:\Users\ and \AppData\Local, so the same tail can be
    ' joined to every profile folder.
    Dim userProfile As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
    Dim rootDir As String = userProfile.Substring(0, userProfile.Length - Path.GetFileName(userProfile).Length)
    Dim userFolder As String = localAppData.Substring(userProfile.Length)
    Dim dirInfo As New DirectoryInfo(rootDir)
    Dim SADir As String
    For Each dir As DirectoryInfo In dirInfo.GetDirectories
      ' For example, a profile folder "name" gives C:\Users\name\AppData\Local\Airlink Express.
      SADir = rootDir + dir.Name + userFolder + "\Airlink Express"
      Try
        ' This profile gets no new backup, so if Old already holds a file from an earlier run,
        ' those values overwrite the current ones.
        If dir.Name = softAccount Then
          ConvertFSKPortSettings(SADir)
        Else
          If (Directory.Exists(SADir)) Then
            If (Not (Directory.Exists(SADir + "\Old"))) Then Directory.CreateDirectory(SADir + "\Old")
            ' The copy overwrites any earlier backup, and ConvertFSKPortSettings then reads it
            ' straight back. For these profiles each value round-trips, and Save only adds missing
            ' columns with their defaults.
            If (File.Exists(SADir + "\fskportsettings.xml")) Then File.Copy(SADir + "\fskportsettings.xml", SADir + "\Old\fskportsettings.xml", True)
            ConvertFSKPortSettings(SADir)
          End If
        End If

      Catch ex As Exception
      End Try

    Next
  End Sub
  Private Sub ConvertFSKPortSettings(ByVal userDir As String)
    ' A missing or empty settings file here throws out to Main's catch, which skips the profile
    ' without writing anything.
    Dim newXmlSettingsFile As New MigrateFSKPort.FSKPortSettingsXML(userDir)

    ' Without a backup, the loaded values are saved back as they are; for example, a file lacking
    ' SoftFSK is written with SoftFSK True.
    If (File.Exists(userDir + "\Old\fskportsettings.xml")) Then
      Dim oldXmlSettingsFile As New MigrateFSKPort.FSKPortSettingsXML(userDir + "\Old")
      newXmlSettingsFile.ComPortName = oldXmlSettingsFile.ComPortName
      newXmlSettingsFile.ComPortNumber = oldXmlSettingsFile.ComPortNumber
      newXmlSettingsFile.FSKSignal = oldXmlSettingsFile.FSKSignal
      newXmlSettingsFile.PTTSignal = oldXmlSettingsFile.PTTSignal
      newXmlSettingsFile.FSKInvert = oldXmlSettingsFile.FSKInvert
      newXmlSettingsFile.PTTInvert = oldXmlSettingsFile.PTTInvert
      newXmlSettingsFile.SoftFSK = oldXmlSettingsFile.SoftFSK
    End If
    newXmlSettingsFile.Save()
  End Sub

End Module
