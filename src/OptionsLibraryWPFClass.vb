' Saves and loads an options object of any type as indented XML in a file named after the running
' executable, and opens a help document beside it. The constructor sets the data, executable and
' help paths from the application folder. Load fills the caller's variable and remembers that
' object, and Save writes the remembered object back, so Load must run before Save. Each operation
' reports success as a Boolean and leaves the detail in ErrorMessage.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

Public Class OptionsLibraryWPFClass
    ''' <summary>
    ''' Set only by Load: to the deserialized object on success, or to the caller's object when the
    ''' file is missing or cannot be read, so a later Save writes the caller's current values.
    ''' </summary>
    Private MyOpt As Object ' Contains the options in library form
    Private ErrorValue As String
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return ErrorValue
        End Get
    End Property
    Private ExeFilenameValue As String ' Filename of the Executable program
    Public Property ExeFilename() As String
        Get
            Return ExeFilenameValue
        End Get
        Set(value As String)
            ExeFilenameValue = value
        End Set
    End Property
    Private HelpFilenameValue As String ' Filename of the Help file
    Public Property HelpFilename() As String
        Get
            Return HelpFilenameValue
        End Get
        Set(value As String)
            HelpFilenameValue = value
        End Set
    End Property
    Private FilenameValue As String ' Filename of the XML
    Public Property Filename() As String
        Get
            Return FilenameValue
        End Get
        Set(value As String)
            FilenameValue = value
        End Set
    End Property


    Public Sub New()
        SetDefaultFilename()
    End Sub

    ' Load the options object from the XML file
    Public Function Load(ByRef MyOptions As Object) As Boolean
        If Not File.Exists(FilenameValue) Then
            MyOpt = MyOptions
            ErrorValue = "File does not exist: " & FilenameValue
            Return False
        End If
        ' Copies the current file to Filename plus ".Backup", replacing any earlier backup, before
        ' anything is parsed.
        BackupOptions()
        ' Read the XML file back in
        Dim mySerializer As New XmlSerializer(MyOptions.GetType)
        Dim myFileStream As New XmlTextReader(New StreamReader(FilenameValue))
        ' A file containing a DTD is rejected; the exception lands in the Catch and Load returns
        ' False.
        myFileStream.DtdProcessing = DtdProcessing.Prohibit
        Try
            MyOpt = mySerializer.Deserialize(myFileStream)
            ErrorValue = ""
        Catch ex As Exception
            ErrorValue = Err.Number & ":  " & Microsoft.VisualBasic.Err.Description

            MyOpt = MyOptions
            myFileStream.Close()
            Return False
        End Try
        myFileStream.Close()

        ' Replaces the caller's variable with the new instance; other references to the old object
        ' keep the old values.
        MyOptions = MyOpt
        Return True
    End Function

    Public Function Save() As Boolean
        Try
            ' If Load never ran, MyOpt is Nothing, GetType throws, and the Catch returns False
            ' with the exception message.
            Directory.CreateDirectory(System.IO.Path.GetDirectoryName(FilenameValue))
            Dim mySerializer As XmlSerializer = New XmlSerializer(MyOpt.GetType)
            Dim mySettings As XmlWriterSettings = New XmlWriterSettings()
            mySettings.Indent = True
            Dim myWriter As XmlWriter = XmlWriter.Create(FilenameValue, mySettings)
            mySerializer.Serialize(myWriter, MyOpt)
            myWriter.Flush()
            myWriter.Close()
            ErrorValue = ""
            Return True
        Catch e As System.Exception
            ErrorValue = e.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes any object to another path without changing Filename or the object Save writes.
    ''' </summary>
    Public Function SaveAs(ByRef ThisObject As Object, ByVal ToFilename As String) As Boolean
        Try
            Directory.CreateDirectory(System.IO.Path.GetDirectoryName(ToFilename))
            Dim mySerializer As XmlSerializer = New XmlSerializer(ThisObject.GetType)
            Dim mySettings As XmlWriterSettings = New XmlWriterSettings()
            mySettings.Indent = True
            Dim myWriter As XmlWriter = XmlWriter.Create(ToFilename, mySettings)
            mySerializer.Serialize(myWriter, ThisObject)
            myWriter.Flush()
            myWriter.Close()
            ErrorValue = ""
            Return True
        Catch e As System.Exception
            ErrorValue = e.Message
            Return False
        End Try
    End Function

    Public Sub ShowHelp()
        If File.Exists(HelpFilename) Then
            Dim MyProcess As New Process
            MyProcess.StartInfo = New ProcessStartInfo(HelpFilename)
            ' Shell execution opens the file in the program associated with its extension.
            MyProcess.StartInfo.UseShellExecute = True
            MyProcess.Start()
        Else
            MsgBox("Help file is missing, it should be found here: " & HelpFilename)
        End If
    End Sub

    Private Sub BackupOptions()
        Dim BackupFilename As String
        BackupFilename = FilenameValue & ".Backup"
        System.IO.File.Copy(FilenameValue, BackupFilename, True)
    End Sub


    Private Sub SetDefaultFilename()
        ' Root off the exe path and name
        Dim MyFolder As String = System.AppDomain.CurrentDomain.BaseDirectory
        MyFolder = MyFolder.TrimEnd("\"c)
        Dim MyFileNameBase As String = System.AppDomain.CurrentDomain.FriendlyName
        ' Keeps the text before the first dot: a FriendlyName of App.exe gives App_Data.xml,
        ' App.exe and App.pdf in the application folder, and My.App.exe gives just My.
        MyFileNameBase = MyFileNameBase.Split("."c)(0)
        FilenameValue = System.IO.Path.Combine(MyFolder, MyFileNameBase & "_Data.xml")
        ExeFilename = System.IO.Path.Combine(MyFolder, MyFileNameBase & ".exe")
        HelpFilename = System.IO.Path.Combine(MyFolder, MyFileNameBase & ".pdf")
    End Sub

End Class
