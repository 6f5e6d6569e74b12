Option Compare Text

Public Class JadeClass

    ' +------------------------------------------------------------------------------------+
    ' |                                                                                    |
    ' | JadeClass                                                                          |
    ' |                                                                                    |
    ' | v1.13                                                                              |
    ' |                                                                                    |
    ' | This class encrypts/decrypts files and strings in VB.NET.                          |
    ' | It uses a PASSWORD and LOOKUP STRING combined with random scapes                    |
    ' | to achieve that randomness that hackers hate.                                      |
    ' | The 5 scape arrays add randomness to the input data but always return             |
    ' | the same output, but will not do so if the password is changed.                    |
    ' | And in addition, the data length is used to better disguise parts of the data.    |
    ' |                                                                                    |
    ' |                                                                                    |
    ' +------------------------------------------------------------------------------------+


    '+-----------------------------------+
    '| Private class-level declarations. |
    '+-----------------------------------+

    ' Nested class to generate the 5 scapes.
    Private Class ScapeClass

        Public Scape As Byte()
        Public Index As Integer
        Public Upperbound As Integer

        Public Sub New(ByVal ScapeData As Byte())
            ' Create a scape class with the specified data.

            Scape = ScapeData
            Upperbound = Scape.GetUpperBound(0)
            Index = 0

        End Sub

        Public Function GetNext() As Byte
            ' Get the next byte in this scape, then update the index.

            GetNext = Scape(Index)
            Index += 1
            If Index > Upperbound Then Index = 0

        End Function

    End Class

    ' The following data block is read from/written to the various files.
    Private ByteData() As Byte

    ' The size of the above block, and a couple of related variables.
    Private DataSize As Integer
    Private PasswordHash As Integer

    ' Name of test file saved locally when encrypting in WPF rather than streams.
    Private JadeTestFilename As String = "JadeTestFile.txt"

    ' Encoding used for all strings read/written to the filesystem.
    ' (IMPORTANT: it MUST be single-byte; it is recommended to leave this as ASCII.)
    Private encoding As System.Text.Encoding = Text.Encoding.ASCII

    ' Lookup data. These need to be class level so the string conversion functions work on
    ' the same data. All 3 derived from the string passed into the '(generic) SetupLookupString' function.
    Private LookupBytes(0) As Byte
    Private LookupMod As Integer
    Private LookupOffset As Integer

    ' Progress monitors.
    Private ProgressIndex As Integer
    Private ProgressMarker As Integer
    Private ProgressValue As Single
    Private StartTime As DateTime
    Private ElapsedTime As TimeSpan
    Private TimeTaken As Single
    Private TimeRemaining As Single

    ' Define the 5 scapes, each containing 256 numbers.
    Private Scape0() As Byte
    Private Scape1() As Byte
    Private Scape2() As Byte
    Private Scape3() As Byte
    Private Scape4() As Byte

    ' Define the sizes of each scape (each is unique).
    Private ScapeMax0 As Integer
    Private ScapeMax1 As Integer
    Private ScapeMax2 As Integer
    Private ScapeMax3 As Integer
    Private ScapeMax4 As Integer

    ' Define the current index of each scape (each is unique).
    Private ScapeIndex0 As Integer
    Private ScapeIndex1 As Integer
    Private ScapeIndex2 As Integer
    Private ScapeIndex3 As Integer
    Private ScapeIndex4 As Integer

    ' Define the allowable shift range
    Private MaxScapeChange As Integer = 10 * 256 ' 10 loops around the maximum scapeMax value (-ve and +ve).

    ' Define the keywords of the string methods.
    Public Const String_Method_Keywords As String = "Ascii,NoQuotes,Filename,Alpha,AlphaNumeric,Uppercase,Lowercase"

    ' Define the 9 constant strings used to setup the 'SetupLookupString' function.
    Private Const Valid_Ascii_Chars As String = " !""#$%&,()+`-./0123456789:;<=>?@ABCDEFGHIJKLMNOPQRSTUVWXYZ[\]^_'abcdefghijklmnopqrstuvwxyz{|}~"
    Private Const Valid_Alpha_Chars As String = " ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"
    Private Const Valid_AlphaNumeric_Chars As String = " 0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"
    Private Const Valid_File_Chars As String = " !#$%&,()+`-.0123456789;=@ABCDEFGHIJKLMNOPQRSTUVWXYZ[]^_'abcdefghijklmnopqrstuvwxyz{}~"
    Private Const Valid_FileNoExt_Chars As String = " !#$%&,()+`-0123456789;=@ABCDEFGHIJKLMNOPQRSTUVWXYZ[]^_'abcdefghijklmnopqrstuvwxyz{}~"
    Private Const Valid_Lowercase_Chars As String = " abcdefghijklmnopqrstuvwxyz"
    Private Const Valid_NoQuotes_Chars As String = " !#$%&,()+`-./0123456789:;<=>?@ABCDEFGHIJKLMNOPQRSTUVWXYZ[\]^_'abcdefghijklmnopqrstuvwxyz{|}~"
    Private Const Valid_Uppercase_Chars As String = " ABCDEFGHIJKLMNOPQRSTUVWXYZ"
    Private Const Valid_URL_Chars As String = "_ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789-.~:/?#[]@!$&'()*+,;=`%"

    ' Define the file extension character, not left in the package or accepted as normal string data.
    Private Const File_Ext_Char As String = "."

    ' Allow the user to retain the same encrypted data length as the original data or not.
    Private KeepBlockLengthValue As Boolean = True

    ' Error notification
    Private StringLookupErrorValue As String
    Private StringConvertErrorValue As String

    ' Define delegates.
    Public Delegate Sub ItemProgressEventHandler(PercentComplete As Single, EstimatedTimeLeft As Single)
    Public Delegate Sub ItemCompleteEventHandler(TimeTaken As Single)

    ' Define the ItemProgress and ItemComplete events. These must be defined here and not in a descendant.
    Public Event ItemProgress As ItemProgressEventHandler
    Public Event ItemComplete As ItemCompleteEventHandler

    Public Delegate Sub ListProgressEventHandler(PercentComplete As Single, EstimatedTimeLeft As Single)
    Public Delegate Sub ListCompleteEventHandler(TimeTaken As Single, ItemSuccessCount As Integer, ItemFailedCount As Integer)

    ' Define the ListProgress and ListComplete events. These must be defined here and not in a descendant.
    Public Event ListProgress As ListProgressEventHandler
    Public Event ListComplete As ListCompleteEventHandler

    '+----------------------------------------+
    '| Declarations available to other users. |
    '+----------------------------------------+

    Public Enum String_Method
        ' Define the 8 different ways of converting a string.
        ASCII
        Alpha
        AlphaNumeric
        Filename
        Lowercase
        NoQuotes
        Uppercase
        URL
    End Enum

    Public Enum ShredLevel
        ' Define the 4 different ways of shredding a file.
        Low
        Medium
        High
        Paranoid
    End Enum

    Private Enum ShredMethod
        ' Define the 5 different ways of shredding a file.
        Zero = &H0
        Ones = &HFF
        OneZero = &H55
        ZeroOne = &HAA
        Random = 2
    End Enum

    'PUBLIC ****************************************************************
    ' Define properties to get error notification.
    Public Property KeepBlockLength As Boolean
        Get
            Return KeepBlockLengthValue
        End Get
        Set(ByVal Value As Boolean)
            KeepBlockLengthValue = Value
        End Set
    End Property

    Public ReadOnly Property StringLookupError As String
        Get
            Return StringLookupErrorValue
        End Get
    End Property

    Public ReadOnly Property StringConvertError As String
        Get
            Return StringConvertErrorValue
        End Get
    End Property

    '+------------+
    '| OPERATIONS |
    '+------------+

    ' ENCRYPT/DECRYPT FILES ------------------------------------------------------------------------

    'PUBLIC ****************************************************************
    Public Sub New()
        ' Initialise the default class.

        Initialise("")

    End Sub

    Public Sub New(ByVal Password As String)
        ' Initialise the default class with a password.

        Initialise(Password)

    End Sub

    Public Function DecryptFile(ByVal FilePath As String) As Boolean
        ' Read and decrypt a file on disk. Fire the ItemComplete event on completion.

        If ReadDataFromFile(FilePath) Then
            DecryptDataBlock()
            DecryptFile = WriteDataToFile(FilePath)
        Else
            ' Cannot find file.
            DecryptFile = False
        End If

        RaiseEvent ItemComplete(TimeTaken)

    End Function

    'PUBLIC ****************************************************************
    Public Function EncryptFile(ByVal FilePath As String) As Boolean
        ' Read and encrypt a file on disk. Fire the ItemComplete event on completion.

        If ReadDataFromFile(FilePath) Then
            EncryptDataBlock(ByteData)
            EncryptFile = WriteDataToFile(FilePath)
        Else
            ' Cannot find file.
            EncryptFile = False
        End If

        RaiseEvent ItemComplete(TimeTaken)

    End Function

    ' ENCRYPT STREAMS OF DATA ----------------------------------------------------------------------

    'PUBLIC ****************************************************************
    Public Sub DecryptBytes(ByRef TheseBytes As Byte())
        ' Decrypt a block of streamed bytes.

        ByteData = TheseBytes
        DecryptDataBlock()

    End Sub

    'PUBLIC ****************************************************************
    Public Sub EncryptDataBlock(ByRef TheseBytes As Byte())
        ' Encrypt a block of streamed bytes.

        ByteData = TheseBytes
        EncryptDataBlock()

    End Sub

    'PUBLIC ****************************************************************
    Public Sub Reset(ByVal Password As String)
        ' Re-initialise the class as needed.

        Initialise(Password)

    End Sub

    'SHREDDER -------------------------------------------------------------------------------------

    'PUBLIC ****************************************************************
    Public Function ShredFile(ByVal FilePath As String) As Boolean
        ' Shred a file on disk with the default number of overwrites.

        ShredFile = ShredFile(FilePath, ShredLevel.Medium)

    End Function

    Public Function ShredFile(ByVal FilePath As String, ByVal UseShredLevel As ShredLevel) As Boolean
        ' Shred a file on disk with the specified shred level. Fire the ItemComplete event on completion.

        StartItemProgress()
        If System.IO.File.Exists(FilePath) Then
            ' Create a byte block large enough to hold the file contents.
            Dim FileSize As Integer = FileLen(FilePath)
            ReDim ByteData(FileSize)
            Try
                ' Shred the file with the required number of overwrites.
                Select Case UseShredLevel
                    Case ShredLevel.Low
                        ' 1 Overwrite. (All zeroes.)
                        ShredData(ShredMethod.Zero)
                        If Not WriteDataToFile(FilePath) Then Exit Try
                    Case ShredLevel.Medium
                        ' 3 Overwrites. (Zero, Random, Ones.)
                        ShredData(ShredMethod.Zero)
                        If Not WriteDataToFile(FilePath) Then Exit Try
                        ShredData(ShredMethod.Random)
                        If Not WriteDataToFile(FilePath) Then Exit Try
                        ShredData(ShredMethod.Ones)
                        If Not WriteDataToFile(FilePath) Then Exit Try
                    Case ShredLevel.High
                        ' 5 Overwrites. (Zero, Random, Ones, Random, Zero.)
                        ShredData(ShredMethod.Zero)
                        If Not WriteDataToFile(FilePath) Then Exit Try
                        ShredData(ShredMethod.Random)
                        If Not WriteDataToFile(FilePath) Then Exit Try
                        ShredData(ShredMethod.Ones)
                        If Not WriteDataToFile(FilePath) Then Exit Try
                        ShredData(ShredMethod.Random)
                        If Not WriteDataToFile(FilePath) Then Exit Try
                        ShredData(ShredMethod.Zero)
                        If Not WriteDataToFile(FilePath) Then Exit Try
                    Case ShredLevel.Paranoid
                        ' 7 Overwrites (OneZero, Zero, Ones, Random, Zero, Ones, Random.)
                        ShredData(ShredMethod.OneZero)
                        If Not WriteDataToFile(FilePath) Then Exit Try
                        ShredData(ShredMethod.Zero)
                        If Not WriteDataToFile(FilePath) Then Exit Try
                        ShredData(ShredMethod.Ones)
                        If Not WriteDataToFile(FilePath) Then Exit Try
                        ShredData(ShredMethod.Random)
                        If Not WriteDataToFile(FilePath) Then Exit Try
                        ShredData(ShredMethod.Zero)
                        If Not WriteDataToFile(FilePath) Then Exit Try
                        ShredData(ShredMethod.Ones)
                        If Not WriteDataToFile(FilePath) Then Exit Try
                        ShredData(ShredMethod.Random)
                        If Not WriteDataToFile(FilePath) Then Exit Try
                End Select
                ShredFile = True
            Catch ex As Exception
                ' Delete error.
                ShredFile = False
            End Try
        Else
            ' Cannot find file.
            ShredFile = False
        End If
        ' Finally, delete the file, once every overwrite has been written.
        If ShredFile Then System.IO.File.Delete(FilePath)

        RaiseEvent ItemComplete(TimeTaken)

    End Function

    'PUBLIC ****************************************************************
    Public Function ShredFolderAndSubfolders(ByVal FolderPath As String) As Integer
        ' Shred and delete an entire folder and it's subfolders with the default number of overwrites. 
        ' Return the number of successfully deleted files.

        ShredFolderAndSubfolders = ShredFolderAndSubfolders(FolderPath, ShredLevel.Medium)

    End Function

    Public Function ShredFolderAndSubfolders(ByVal FolderPath As String, ByVal UseShredLevel As ShredLevel) As Integer
        ' Shred and delete an entire folder and it's subfolders with the specified shred level.
        ' Return the number of successfully deleted files.

        Dim FolderList As IReadOnlyCollection(Of String)
        Dim i As Integer
        Dim RootPath As String = FolderPath

        ' Get a list of subfolders.
        FolderList = My.Computer.FileSystem.GetDirectories(FolderPath, FileIO.SearchOption.SearchAllSubDirectories)

        ' Shred and delete the files from the last subfolder upwards, as the number of deleted files is 0 from 1..N
        ' but the count from 0..N-1
        ShredFolderAndSubfolders = 0
        For i = FolderList.Count - 1 To 0 Step -1
            ' Shred/delete each file in the subfolder from the last file upward.
            FolderPath = FolderList(i)
            ShredFolderAndSubfolders += ShredFolder(FolderPath, UseShredLevel)
        Next

        ' Finally, shred/delete the files in the folder itself.
        ShredFolderAndSubfolders += ShredFolder(RootPath, UseShredLevel)

    End Function

    Public Function ShredFolder(ByVal FolderPath As String) As Integer
        ' Shred and delete the files in a folder, but not it's subfolders, with the default number of overwrites. 
        ' Return the number of successfully deleted files.

        ShredFolder = ShredFolder(FolderPath, ShredLevel.Medium)

    End Function

    Public Function ShredFolder(ByVal FolderPath As String, ByVal UseShredLevel As ShredLevel) As Integer
        ' Shred and delete the files in a folder, but not it's subfolders, with the specified shred level.
        ' Return the number of successfully deleted files.

        Dim FileList() As String

        ' Get a list of files.
        FileList = System.IO.Directory.GetFiles(FolderPath)

        ' Shred and delete the files.
        ShredFolder = 0
        For Each File As String In FileList
            If ShredFile(File, UseShredLevel) Then
                ShredFolder += 1
            End If
        Next

    End Function

    ' ENCRYPT/DECRYPT STRING/FILE PATHS ------------------------------------------------------------

    'PUBLIC ****************************************************************
    Public Function DecryptFilename(ByVal ThisString As String) As String
        ' Decrypt a filename to a valid Windows filename.

        SetupLookupString(Valid_File_Chars)
        Return DecodeString(ThisString)

    End Function

    Public Function DecryptFilenameOnly(ByVal ThisString As String) As String
        ' Decrypt a filename to a valid Windows filename keeping the file extension.

        Dim Filename As String = System.IO.Path.GetFileNameWithoutExtension(ThisString)
        Dim FileExt As String = System.IO.Path.GetExtension(ThisString)
        SetupLookupString(Valid_FileNoExt_Chars)
        Return DecodeString(Filename, File_Ext_Char) & FileExt

    End Function

    'PUBLIC ****************************************************************
    Public Function DecryptFolder(ByVal FolderPath As String) As String
        ' Decrypt a folder to a valid Windows filename.

        Dim Foldername As String = GetFolderName(FolderPath)
        SetupLookupString(Valid_File_Chars)
        Return DecodeString(Foldername)

    End Function

    'PUBLIC ****************************************************************
    Public Function GetFolderName(ByVal FolderPath As String) As String
        ' Separate and return the Folder Name from the FolderPath. (Cross-platform.)

        Return FolderPath.Split(IO.Path.DirectorySeparatorChar).Last()

    End Function

    ' ENCRYPT/DECRYPT STRING -----------------------------------------------------------------------

    Public Function DecryptString(ByVal ThisString As String, ByVal StringMethod As String_Method) As String
        ' Decrypt a string by a predefined lookup string.

        SetupLookupString(GetStringForStringMethod(StringMethod))
        Return DecodeString(ThisString)

    End Function

    'PUBLIC ****************************************************************
    Public Function DecryptString(ByVal ThisString As String, ByVal ValidString As String) As String
        ' Decrypt a string by a user-defined lookup string.

        SetupLookupString(ValidString)
        Return DecodeString(ThisString)

    End Function

    Public Function EncryptFilename(ByVal ThisString As String) As String
        ' Encrypt a filename to the hidden internal format.

        SetupLookupString(Valid_File_Chars)
        Return EncodeString(ThisString)

    End Function

    Public Function EncryptFilenameOnly(ByVal ThisString As String) As String
        ' Encrypt a filename to the hidden internal format, keeping the file extension.

        Dim Filename As String = System.IO.Path.GetFileNameWithoutExtension(ThisString)
        Dim FileExt As String = System.IO.Path.GetExtension(ThisString)
        SetupLookupString(Valid_FileNoExt_Chars)
        Return EncodeString(Filename, File_Ext_Char) & FileExt

    End Function

    Public Function EncryptFolder(ByVal FolderPath As String) As String
        ' Encrypt a folder to the hidden internal format.

        Dim Foldername As String = GetFolderName(FolderPath)
        SetupLookupString(Valid_File_Chars)
        Return EncodeString(Foldername)

    End Function

    ' ENCRYPT/DECRYPT STRING -----------------------------------------------------------------------

    Public Function EncryptString(ByVal ThisString As String, ByVal StringMethod As String_Method) As String
        ' Encrypt a string by a predefined lookup string.

        SetupLookupString(GetStringForStringMethod(StringMethod))
        Return EncodeString(ThisString)

    End Function

    'PUBLIC ****************************************************************
    Public Function EncryptString(ByVal ThisString As String, ByVal ValidString As String) As String
        ' Encrypt a string by a user-defined lookup string.

        SetupLookupString(ValidString)
        Return EncodeString(ThisString)

    End Function

    ' MISC. ----------------------------------------------------------------------------------------

    Function RemoveIllegalFileNameCharacters(ByVal Filename As String) As String
        ' Remove all illegal characters from a given filename so that it can be loaded/saved.

        Dim regexSearch = New String(System.IO.Path.GetInvalidFileNameChars()) & New String(System.IO.Path.GetInvalidPathChars())
        Dim reg = New System.Text.RegularExpressions.Regex(String.Format("[{0}]", System.Text.RegularExpressions.Regex.Escape(regexSearch)))
        Return reg.Replace(Filename, "")

    End Function

    '+--------------------------------+
    '| NON-SHARED PRIVATE OPERATIONS. |
    '+--------------------------------+

    'PRIVATE ***************************************************************
    Private Sub Initialise(ByVal CryptPassword As String)
        ' Initialise the class with a given password and lookup string.

        ' Generate the fixed scape for the password.
        GeneratePasswordScape(CryptPassword)

        ' Generate the fixed scapes.
        ' (Note that each scape is identical on all systems.)
        Scape1 = New Byte() _
                 {&HBF, &HDE, &HC, &HD1, &HC4, &H98, &HC2, &H45, &HEB, &HD5, &H35, &HAF, &H9F, _
                  &H26, &H41, &HD2, &HA5, &H8, &HFC, &HB6, &HF4, &H69, &H32, &H4E, &HC6, &H68, _
                  &H12, &H57, &HEF, &H5D, &H26, &H83, &H6E, &H19, &H88, &HD7, &H42, &H6E, &H54, _
                  &H52, &H7E, &HF2, &H59, &HCF, &HA0, &H1, &H14, &H2C, &H1F, &H1, &HDE, &HAC, _
                  &H43, &HEA, &H64, &H9A, &H39, &H5, &H58, &H30, &H67, &HF3, &H66, &HB6, &HFD, _
                  &HF2, &H6A, &HEE, &HCD, &H5C, &HE0, &HB0, &H5C, &H70, &H9B, &HD2, &H39, &H55, _
                  &HBA, &H4A, &H8D, &H5C, &HD9, &H97, &HF4, &H86, &H84, &H5C, &H8B, &H46, &HF1, _
                  &H4F, &H4A, &H88, &HEE, &H51, &H95, &HF1, &H18, &HDE, &HD, &H69, &H4E, &HA8, _
                  &HAC, &HD7, &H65, &H7F, &H11, &H2B, &H1D, &H74, &H18, &HA2, &H54, &H3E, &HAE, _
                  &H45, &H7A, &HDD, &HE4, &HB3, &H45, &H7C, &H41, &H21, &HA6, &H9C, &H5D, &H9F, _
                  &HFB, &H6F, &HAB, &H9D, &H86, &H82, &H97, &HAD, &H1E, &H9F, &HD1, &H8A, &H24, _
                  &HF2, &HE8, &H5A, &HB9, &H6A, &H1A, &H30, &H2E, &H62, &H6A, &HD5, &HBC, &H81, _
                  &HF4, &HC8, &H76, &HDF, &H7E, &H83, &H7B, &H69, &H4F, &H0, &H70, &H86, &H44, _
                  &H7C, &H2E, &HFA, &H20, &H7B, &HB7, &HB, &H24, &HC, &H6F, &HE3, &HDF, &H4E, _
                  &H89, &H36, &H48, &H33, &HBF, &H25, &HA, &H84, &H46, &H61, &H1F, &H26, &H1, _
                  &H93, &HA0, &H9B, &HF4, &HFC, &HDC, &HCB, &HFC, &H58, &HA7, &H5, &HBE, &H9, _
                  &HF4, &H41, &HDE, &H71, &HA7, &HA8, &H71, &HA0, &HA4, &H56, &HB4, &H2F, &H2C, _
                  &H5E, &HFE, &H6B, &H69, &HE, &HF3, &HB6, &H47, &H75, &HFB, &H2B, &H86, &H23, _
                  &HF2, &H81, &HD, &H30, &H21, &H32, &H82, &H7F, &H6E, &HDC, &H17, &H44, &HCF, _
                  &HE7, &HA7, &HC4, &H5, &H68, &H1, &H5C, &H86, &H45, &H83, &HC5, &HBB, &H9A, _
                  &HEC, &H96, &H6B, &H5C, &H6B, &HB, &H77, &H3C, &HFB, &H4, &HC9, &HCF, &HF3, _
                  &H51, &H87, &HEB, &HD9, &H2C, &H8C, &H54, &H78, &H7, &H18, &H98, &H32, &H89, _
                  &HC6, &H37, &H97, &HD3, &HBF, &H7, &H35, &H7, &H2E, &HD7, &HB2, &HB, &HF3, _
                  &H53, &H19, &H8A, &H9C, &H27, &H72, &H3C, &H91, &H68, &H95, &H68, &H8E, &H2F, _
                  &H3F, &HA7, &H57, &H87, &H66, &HEA, &HA7, &H89, &HCA, &HBE, &H69, &HC5, &HCD, _
                  &HCF, &H2A, &HE4, &H84, &HAB, &HCF, &H8C, &HE, &HC9, &H83, &H84, &H25, &HCA, _
                  &HF4, &H19, &HF2, &HFE, &HBF, &HC0, &H26, &H2A, &H28, &HFC, &H46, &H89, &HF, _
                  &H82, &H46, &H10, &H1F, &H9B, &H5A, &HF6, &H49, &HCB, &H9, &H74, &H71, &HB0, _
                  &H83, &HC9, &H67, &H2C, &H34, &H82, &H18, &HC6, &H99, &HF8, &H6, &H4E, &H53, _
                  &H1A, &HF5, &HC0, &H7A, &H6D, &HE7, &H6B, &H33, &H50, &H4B, &H53, &H85, &H85, _
                  &H72, &HD3, &H68, &HED, &H42, &H87, &H1F, &H93, &H2E, &H68, &HC8, &HEC, &H65, _
                  &H39, &H32, &H5D, &H4A, &H23, &HEE, &HFE, &H25, &H9C, &HA9, &H9E, &H18, &H8C, _
                  &HB8, &H7, &H54, &HB3, &HF5, &H83, &H8C, &H45, &HCA, &H9F, &HAA, &HD8, &H8B, _
                  &H2E, &HC2, &H80, &H9, &H91, &H44, &H39, &H64, &H36, &H75, &H85, &H20, &H5F, _
                  &H20, &H55, &H7B, &H25, &H88, &H2D, &HFE, &HBC, &HA2, &H84, &H53, &HF8, &H81, _
                  &H69, &H56, &H10, &H12, &H6D, &H6E, &HA2, &H9, &HBC, &H1E, &HF8, &H1B, &H8D, _
                  &HD7, &H8A, &H6E, &HBD, &H11, &HC4, &H4E, &HB6, &H99, &H9, &H21, &H96, &H2D, _
                  &HF7, &H9D, &H8D, &H46, &HED, &H38, &H87, &H35, &HCA, &HE0, &HC, &H71, &HF8, _
                  &HED, &H64, &H30, &HAA, &H54}

        Scape2 = New Byte() _
                 {&HD3, &HF5, &HCB, &H8A, &HBE, &H3F, &H12, &H88, &H88, &HD4, &HBD, &H8D, &HAB, _
                  &H16, &H34, &HAB, &HFD, &H53, &H21, &H3C, &H86, &H47, &HDD, &H82, &H8F, &HE2, _
                  &H27, &H8A, &HFB, &H4C, &H1C, &H56, &HDB, &H26, &H63, &H3A, &H3C, &H13, &HA9, _
                  &H87, &H43, &H78, &H4D, &H67, &H7D, &H7F, &H5C, &H8, &H70, &H62, &HBF, &HFD, _
                  &H76, &HE6, &HB3, &HE1, &HCB, &H25, &H7A, &H3D, &HE4, &H91, &H50, &HAB, &H2, _
                  &H36, &HA1, &H3C, &H8, &H3F, &H79, &H18, &H89, &HBC, &H3C, &H64, &H26, &HA3, _
                  &H97, &H69, &H17, &H14, &HB6, &HF2, &H7, &HE1, &HB8, &HF5, &H25, &H4D, &H60, _
                  &H76, &H78, &H14, &HD, &HA9, &H72, &HAC, &HEC, &H57, &HC9, &HCB, &H6C, &H82, _
                  &H82, &H29, &HF2, &H4C, &H4E, &H87, &HCE, &H15, &H1A, &HF0, &H6E, &HE4, &HE2, _
                  &H3F, &HD2, &H8, &HC6, &HE1, &H40, &HFF, &H5F, &HDC, &H39, &H96, &H53, &H10, _
                  &HAB, &H52, &H27, &HBD, &H68, &HF, &H55, &H46, &HD7, &HE7, &H9F, &H35, &HEA, _
                  &H55, &HA2, &H7E, &H50, &H9A, &HAE, &H8, &HEB, &H60, &HD5, &H69, &H84, &H9E, _
                  &H42, &HF1, &HBE, &HBB, &HCC, &HEB, &H48, &HF6, &HCB, &H1F, &H57, &H5, &H2B, _
                  &H9B, &H54, &HFC, &HBF, &HB4, &HD1, &H71, &HD7, &H47, &HC2, &HDE, &H14, &H44, _
                  &HEA, &H46, &H7B, &H6E, &H93, &H1C, &HC9, &H5C, &H82, &H60, &H6}

        Scape3 = New Byte() _
                 {&H1B, &HF6, &H41, &HBE, &H59, &HC7, &H72, &H7F, &H5B, &H31, &H1D, &H4, &H7D, _
                  &HF6, &H8B, &HC1, &H75, &HC5, &H43, &H6E, &H28, &HB8, &H80, &HAE, &HC2, &H21, _
                  &HE3, &HEF, &H5, &H86, &H66, &H91, &HE1, &HEA, &H91, &H4A, &H46, &H4E, &HF0, _
                  &HC9, &H36, &H78, &HC4, &H99, &H1E, &HF3, &HF9, &H49, &H66, &H57, &H58, &HCA, _
                  &H47, &HCA, &HFE, &H18, &HDD, &HC7, &HD, &H1C, &H7D, &H1E, &HA1, &HD1, &H48, _
                  &H3D, &H6, &HA7, &H0, &HAD, &H28, &H24, &H1B, &HDF, &H4A, &HD1, &H16, &H29, _
                  &HFB, &H54, &HC, &HC, &H46, &HDA, &H87, &HB8, &H2A, &HB8, &H96, &HD2, &H49, _
                  &H51, &H20, &H74, &HE4, &H3A, &H77, &H76, &H7, &H9C, &H30, &HEC, &H1, &HDA, _
                  &H33, &HEF, &H17, &H74, &HE, &HA1, &H7A, &H2B, &H8E, &H6B, &H75, &H67, &H91, _
                  &H89, &HEB, &HD5, &H16, &HC9, &H1, &H54, &H96, &H8F, &H18, &H12, &H97, &H1D, _
                  &HFE, &HF2, &H7E, &H11, &H65, &H32, &HA5, &H2F, &H94, &H4A, &HAD, &H61, &H5C, _
                  &H17, &H16, &HFC, &H4E, &H38, &HC, &H45, &H2B, &HB8, &H84, &H34, &H9C, &HEE, _
                  &H88, &H78, &H23, &HA2, &HCF, &HBA, &H52, &H71, &H91, &H26, &H3B, &H73, &H99, _
                  &H28, &H27, &H1A, &H9C, &H73, &H8A, &H5E, &HC9, &H48, &H37, &H17, &HA1, &HF5, _
                  &HD1, &HAA, &H9, &H9C, &H82, &HE7, &H9E, &H35, &HEF, &H32, &H48, &HD6, &H6B, _
                  &HE1, &H12, &H32, &H6A, &HE6, &H39, &H60, &H39, &HAE, &H82, &HDE, &HED, &H48, _
                  &HD1, &HD6, &H99, &HCA, &HF8, &HA0, &HC5, &HF1, &HCD, &H87, &H1B, &H7, &H7F, _
                  &HD0, &H62, &HA, &H2A, &HF8, &HB1, &HA, &HA8, &H3E, &HDC, &HD3, &HAA, &H61, _
                  &H33, &HCC, &H8, &HAB, &H6C, &H1F, &H56, &H2E, &HDD, &H1A, &HB8, &H4E, &HEE, _
                  &HD5, &HF7, &H80, &HCF, &H16, &HD4, &H50, &H66, &H71, &H9C, &HA9, &H8C, &HB4, _
                  &HFC, &H51, &H78, &H82, &H17, &HB3, &H7B, &H3D, &HD6, &HE1, &HEE, &H29, &H7F, _
                  &HD9, &H69, &HCF, &H8A, &H7, &H36, &HA0, &HAF, &HC, &H6, &HDB, &H44, &HBE, _
                  &HE2, &HB1, &HC6, &H70, &H64, &HA6, &HB6, &H73, &H26, &H3A, &HA6, &HDC, &H7B, _
                  &HC9, &H93, &H88, &H5D, &HB0, &H75, &H5E, &HA7, &HB1, &H15, &HD4, &H84, &H98, _
                  &H1F, &HB5, &H28, &H1F, &H78, &H21, &HBE, &H10, &HD1, &HD5, &HA1, &HA9, &H7D, _
                  &HAC, &HCE, &H44, &H7F, &H66, &H99, &H37, &HE8, &HA9, &HA0, &HFA, &H60, &H45, _
                  &HFE, &H87, &H2, &HBC, &HC1, &H7, &H6D, &H2, &H9D, &HAA, &H17, &H81, &HE1, _
                  &HD7, &HE5, &H60, &HAB, &H85, &HF9, &H5, &H58}

        Scape4 = New Byte() _
                 {&H83, &H85, &H3A, &HDC, &HE6, &H66, &HBE, &H25, &HD1, &H99, &H8D, &HBC, &H3C, _
                  &H1, &H91, &H35, &H7F, &H6D, &HF2, &H69, &H20, &H17, &H8A, &H19, &HEA, &H71, _
                  &H9A, &HD3, &H3F, &H22, &HBB, &H1A, &HAE, &H4B, &H17, &HC1, &HC8, &HE, &HD8, _
                  &H98, &H30, &H51, &HE1, &H4A, &HF2, &HBF, &HBC, &H86, &H16, &H10, &HD4, &H5D, _
                  &H74, &H8B, &HE5, &HEC, &HC9, &HC9, &HB0, &H3A, &HB, &HBB, &HF3, &H63, &HFA, _
                  &HEE, &H98, &HF7, &HF8, &HE, &H2D, &H9D, &H1A, &HA9, &H94, &HFC, &H7F, &H36, _
                  &HFC, &HDB, &HE1, &H56, &HF, &H86, &H69, &H59, &H6D, &H74, &HC8, &H4, &H5A, _
                  &H28, &H83, &H92, &HB3, &H55, &H8E, &HF8, &H27, &H45, &H1D, &H6E, &HA3, &H7B, _
                  &HB7, &H2A, &HE, &H98, &H8C, &H6F, &H37, &H7B, &H8, &HC6, &HC, &HAC, &HA8, _
                  &H8B, &HC, &HFB, &HD, &HAC, &HFE, &H64, &H4E, &HAE, &HE4, &H36, &H93, &HF1, _
                  &H2B, &H74, &HE0, &H34, &H24, &H7C, &H2E, &H5B, &HB8, &HE6, &HC0, &H70, &H56, _
                  &HAF, &HB4, &HE9, &H31, &H97, &HD9, &H29, &HA9, &HC7, &HC0, &H48, &H6, &HB7, _
                  &H16, &H17, &H6C, &H4F, &H30, &H5F, &HB, &H4C, &HE8, &H6A, &H97, &HE6, &HA8, _
                  &HC5, &HF8, &HB0, &HC4, &H43, &H42, &HBF, &HD, &H45, &HE7, &HE, &HA2, &H39, _
                  &H2B, &H21, &HA, &H61, &HD9, &HE9, &H80, &HD6, &H35, &HE8, &H8E, &HCC, &H31, _
                  &H95, &HDE, &H17, &HE4, &H2, &H4C, &HEE, &H37, &HBC, &H3F, &HF0, &HE2, &HF3, _
                  &H3A, &H64, &H97, &HDB, &HAE, &HC5, &H7C, &H51, &H13, &H7E, &HDF, &HC2, &H36, _
                  &HF2, &H25, &H49, &HD5, &HBF, &H4, &H17, &H69, &H44, &HF2, &H18, &H43, &H60, _
                  &HDE, &HD3, &HDA, &H7D, &H1D, &H92, &H64, &HCE, &HA7, &HC4, &HA3, &HD4, &H83, _
                  &H9F, &H2, &H27, &H80, &HA, &HE0, &H73, &H26, &HB9, &H2C, &HC1, &HEC, &H9A, _
                  &H32, &HF8, &HAB}

        ' Note each scape is a different length.
        ScapeMax1 = Scape1.GetUpperBound(0)
        ScapeMax2 = Scape2.GetUpperBound(0)
        ScapeMax3 = Scape3.GetUpperBound(0)
        ScapeMax4 = Scape4.GetUpperBound(0)

    End Sub

    'PRIVATE ***************************************************************
    Private Sub GeneratePasswordScape(ByVal CryptPassword As String)
        ' Generate a password dependent 'Scape', that is unique and not dependent on the byte length.

        ' Setup the seed array that generates the password dependent scape.
        Dim SeedScape() As Byte = New Byte() _
                           {&H88, &H5C, &HA, &H71, &H1C, &HEA, &HC5, &H54, &H78, &H8, &H14, &HAA, &HE6, _
                            &HA8, &HB2, &H97, &HD, &HA8, &H95, &H84, &HC3, &H54, &H68, &HC2, &H22, &H2D, _
                            &H3C, &H70, &HDE, &HE8, &H7B, &H9E, &HD5, &HBA, &H1D, &HB2, &HE8, &HD3, &H1E, _
                            &HB, &HA, &H28, &H2F, &HE5, &H96, &H76, &HAB, &H7D, &HE6, &H84, &HCE, &H75, _
                            &H21, &HA8, &H21, &H79, &H54, &H8C, &H39}

        Dim i, c, SeedLen, CheckSum, RandowOff As Integer
        Dim UseThisPassword As String

        ' Trim any illegal or leading spaces in the password.
        UseThisPassword = Trim(CryptPassword)

        ' If the user password is null, then use the default password scape.
        SeedLen = Len(UseThisPassword)
        If SeedLen = 0 Then
            Scape0 = SeedScape
            PasswordHash = 0
        Else

            ' Create the password based scape by combining the user password with the SeedString.
            ReDim Scape0(SeedLen)
            CheckSum = 0 ' This will form a check-sum for the password, or hash.
            For i = 1 To SeedLen

                ' Define an array to hold the combined the user password 'seeded' by the index i
                c = Asc(Mid(UseThisPassword, i, 1)) + i
                Scape0(i) = c And &HFF
                CheckSum += c

            Next

            ' Create a random offset
            Scape0(0) = CheckSum Mod &HFF
            PasswordHash = CheckSum * 3
            RandowOff = 1 + CheckSum Mod 5
            ReDim Preserve Scape0(SeedLen + RandowOff)
            For i = 1 To RandowOff
                c = SeedScape(i)
                Scape0(SeedLen + i) = c
            Next

        End If

        ScapeMax0 = Scape0.GetUpperBound(0)

    End Sub

    Private Function HashFilename(ByVal FilePath As String) As Integer
        ' Used to get a hash to add randomness to the decryption.

        Return FilePath.Length

    End Function

    'PRIVATE ***************************************************************
    Private Sub IndexInitialise(ByVal SeedA As Integer, ByVal SeedB As Integer)
        ' Initialise the index of each scape with given seeds SeedA and SeedB,
        ' using the remaining seeds of the 5 scapes.

        IndexInitialise(SeedA, SeedB, SeedA, SeedB)

    End Sub

    Private Sub IndexInitialise(ByVal SeedA As Integer, ByVal SeedB As Integer, ByVal SeedC As Integer, ByVal SeedD As Integer)
        ' Initialise the index of each scape with given seeds.

        ScapeIndex0 = SeedA Mod ScapeMax0
        ScapeIndex1 = SeedB Mod ScapeMax1
        ScapeIndex2 = SeedC Mod ScapeMax2
        ScapeIndex3 = SeedD Mod ScapeMax3
        ScapeIndex4 = (SeedC + SeedD) Mod ScapeMax4

    End Sub

    'PRIVATE ***************************************************************
    Private Sub IndexNext()
        ' Calculate the next 5 index numbers for each scape.
        ' This is using the Cascade Counter principle.

        ScapeIndex0 -= 1
        If ScapeIndex0 < 0 Then
            ScapeIndex0 = ScapeMax0
        End If

        ScapeIndex1 -= 1
        If ScapeIndex1 < 0 Then
            ScapeIndex1 = ScapeMax1
        End If

        ScapeIndex2 -= 1
        If ScapeIndex2 < 0 Then
            ScapeIndex2 = ScapeMax2
        End If

        ScapeIndex3 -= 1
        If ScapeIndex3 < 0 Then
            ScapeIndex3 = ScapeMax3
        End If

        ScapeIndex4 -= 1
        If ScapeIndex4 < 0 Then
            ScapeIndex4 = ScapeMax4
        End If

    End Sub

    'PRIVATE ***************************************************************
    Private Sub SetupLookupString(ByVal ThisLookupString As String)
        ' String class level variables based upon the new lookup string. (Calculated only once.)

        ThisLookupString = ValidateLookupString(ThisLookupString)

        ' Create a byte array based upon the new lookup string.
        ' (Since this is ASCII/utf-8 the length is equivalent to characters!)
        LookupBytes = encoding.GetBytes(ThisLookupString)
        LookupMod = LookupBytes.Length

        LookupOffset = LookupMod * 6 * 256 ' Allow 6 loops around the lookup string.

    End Sub

    'PRIVATE ***************************************************************
    Private Function ValidateLookupString(ByVal ThisLookupString As String) As String
        ' Remove duplicate characters.

        Dim TestValue As Integer
        Dim Index As Integer
        Dim i As Integer

        StringLookupErrorValue = ""
        Index = ThisLookupString.Length - 1
        i = 0
        Do
            TestValue = ThisLookupString.IndexOf(ThisLookupString.Chars(i), i + 1)
            If TestValue >= 0 Then
                ThisLookupString = ThisLookupString.Remove(TestValue, 1)
                Index -= 1
                If StringLookupErrorValue <> "" Then
                    StringLookupErrorValue &= vbCrLf
                End If
                StringLookupErrorValue &= "Error: removed duplicate character " & ThisLookupString.Chars(i)
            End If
            i += 1
        Loop While i < Index

        Return ThisLookupString

    End Function

    'PRIVATE ***************************************************************
    Private Sub DecryptDataBlock()
        ' Decode each byte of the block in place.

        DataSize = ByteData.Length

        StartItemProgress()
        IndexInitialise(PasswordHash, DataSize)

        For i = 0 To ByteData.GetUpperBound(0)
            ByteData(i) = DecodeByte(ByteData(i))
            IndexNext()
            ProgressUpdate()
        Next

        RaiseEvent ItemProgress(1, 0)

    End Sub

    'PRIVATE ***************************************************************
    Private Sub EncryptDataBlock()
        ' Encrypt each byte of the block in place.

        DataSize = ByteData.Length

        StartItemProgress()
        IndexInitialise(PasswordHash, DataSize)

        For i = 0 To ByteData.GetUpperBound(0)
            ByteData(i) = EncodeByte(ByteData(i))
            IndexNext()
            ProgressUpdate()
        Next

        RaiseEvent ItemProgress(1, 0)

    End Sub

    'PRIVATE ***************************************************************
    Private Function ReadDataFromFile(ByVal FilePath As String) As Boolean
        ' Read the data from the given file into memory.

        If System.IO.File.Exists(FilePath) Then
            Try
                ByteData = System.IO.File.ReadAllBytes(FilePath)
            Catch ex As Exception
                ' Read error.
                Return False
            End Try
            Return True
        Else
            ' File not found.
            Return False
        End If

    End Function

    'PRIVATE ***************************************************************
    Private Function WriteDataToFile(ByVal FilePath As String) As Boolean
        ' Write the encoded/decoded or shredded data to the transfer file.

        Dim attributes As IO.FileAttributes = IO.File.GetAttributes(FilePath)

        If (attributes And IO.FileAttributes.ReadOnly) <> 0 Then
            attributes = attributes And (Not IO.FileAttributes.ReadOnly)
            IO.File.SetAttributes(FilePath, attributes)
        End If

        Try
            System.IO.File.WriteAllBytes(FilePath, ByteData)
        Catch ex As Exception
            ' Write error.
            Return False
        End Try
        Return True

    End Function

    'PRIVATE ***************************************************************
    Private Function ShredData(ByVal UseThisShredMethod As ShredMethod) As Boolean
        ' Overwrite the ByteArray with zeroes, ones or random bytes.

        Dim ByteInt As Integer
        Dim Rnd As New System.Random()
        Dim Overwrite As Byte

        ' If random then shred each block individually, otherwise shred with a constant byte.
        Select Case UseThisShredMethod
            Case ShredMethod.Random
                Rnd.NextBytes(ByteData)
                ShredData = True
            Case Else
                Overwrite = UseThisShredMethod
                For ByteInt = 0 To ByteData.GetUpperBound(0)
                    ByteData(ByteInt) = Overwrite
                    ProgressUpdate()
                Next
                ShredData = True
        End Select

    End Function

    'PRIVATE ***************************************************************
    Private Function EncodeByte(ByVal B As Byte) As Byte
        ' Encode a byte by addng the next random offset to the original byte.
        ' The lookup string will be used to create the new byte.

        EncodeByte = CInt(B) + Scape0(ScapeIndex0) + Scape1(ScapeIndex1) + Scape2(ScapeIndex2) + Scape3(ScapeIndex3) + Scape4(ScapeIndex4) And &HFF

    End Function

    'PRIVATE ***************************************************************
    Private Function DecodeByte(ByVal B As Byte) As Byte
        DecodeByte = B + MaxScapeChange - Scape0(ScapeIndex0) - Scape1(ScapeIndex1) - Scape2(ScapeIndex2) - Scape3(ScapeIndex3) - Scape4(ScapeIndex4) And &HFF

    End Function

    'PRIVATE ***************************************************************
    Private Function EncodeString(ByVal ThisString As String) As String
        ' Encode the string by replacing each lookup character with a random one in the lookup string.

        Return EncodeString(ThisString, "")

    End Function

    Private Function EncodeString(ByVal ThisString As String, ByVal Excludestring As String) As String
        ' Encode the string by replacing each lookup character with a random one in the lookup string. Exclude those in the exclude string.

        Dim i As Integer
        Dim c As Integer = Nothing
        Dim Rnd1 As Integer = Nothing
        Dim Rnd2 As Integer = Nothing

        If ThisString = "" Then
            Return ThisString
        End If

        ' Get the string byte length.
        DataSize = Len(ThisString)

        ' Get the characters which are to be ignored during Encryption.
        Dim Exclude() As Byte = encoding.GetBytes(Excludestring)

        ' Clear any previous error values.
        StringConvertErrorValue = ""

        ' Set the first two scape indexes by cycling along 2/3 stage if the BlockLengthValue is true,
        ' or randomly if False.
        If KeepBlockLengthValue Then
            IndexInitialise(PasswordHash, DataSize)
        Else
            Randomize()
            Rnd1 = (LookupMod - 1) * Rnd()
            Rnd2 = (LookupMod - 1) * Rnd()
            IndexInitialise(Rnd1, Rnd2, PasswordHash, DataSize)
        End If

        ' Convert the string to bytes.
        ByteData = encoding.GetBytes(ThisString, 0, DataSize)

        ' Encode each applicable byte in place.
        For i = DataSize - 1 To 0 Step -1

            c = ByteData(i)
            If Not Exclude.Contains(c) Then

                ' Replace the base 256 character with a base lookup code. (Points to the character location in the lookup string.)
                c = IndexOfLookup(c)

                ' Encode this code using the current random offset.
                c = c + Scape0(ScapeIndex0) + Scape1(ScapeIndex1) + Scape2(ScapeIndex2) + Scape3(ScapeIndex3) + Scape4(ScapeIndex4)

                ' Ensure the encoded code is still within the lookup string.
                c = c Mod LookupMod

                ' Replace the "lookup string" code with the actual character from the lookup string.
                ByteData(i) = LookupBytes(c)

                ' Move the random offset to it's new position within the five scapes.
                IndexNext()

            End If

        Next

        ' Return the encoded string.
        If KeepBlockLengthValue Then
            Return New String(encoding.GetChars(ByteData))
        Else
            ' Add the two lookup characters Rnd1,Rnd2 to the start of the string.
            Return Chr(LookupBytes(Rnd1)) & Chr(LookupBytes(Rnd2)) & New String(encoding.GetChars(ByteData))
        End If

    End Function

    'PRIVATE ***************************************************************
    Private Function DecodeString(ByVal ThisString As String) As String
        ' Decode the string by replacing each lookup character with a reverse random one in the lookup string.

        Return DecodeString(ThisString, "")

    End Function

    Private Function DecodeString(ByVal ThisString As String, ByVal ExcludeString As String) As String
        ' Decode the string by replacing each lookup character with a reverse random one in the lookup string. No conversion for excluded characters.

        Dim i As Integer
        Dim c As Integer = Nothing
        Dim Rnd1 As Integer = Nothing
        Dim Rnd2 As Integer = Nothing
        Dim Rnd3 As Integer

        If ThisString = "" Then
            Return ThisString
        End If

        ' Get the string byte length.
        DataSize = Len(ThisString)

        ' Get the characters which are to be ignored during Decryption.
        Dim Exclude() As Byte = encoding.GetBytes(ExcludeString)

        ' Clear any errors.
        StringConvertErrorValue = ""

        If KeepBlockLengthValue Then
            ' Get the unencoded string as the lookup string. Set the first two scape indexes based upon the lookup string.
            Rnd3 = 0
            IndexInitialise(PasswordHash, DataSize)
            ByteData = encoding.GetBytes(ThisString)
        Else
            ' Get the first two characters of the encrypted string (Rnd1,Rnd2).
            ' Use these to set the first two scape indexes.
            Rnd1 = Asc(Mid(ThisString, 1, 1))
            Rnd1 = IndexOfLookup(Rnd1)
            Rnd2 = Asc(Mid(ThisString, 2, 1))
            Rnd2 = IndexOfLookup(Rnd2)
            Rnd3 = 2
            IndexInitialise(Rnd1, Rnd2, PasswordHash, DataSize - Rnd3)
            ByteData = encoding.GetBytes(ThisString, Rnd3, DataSize - Rnd3)
        End If

        For i = ByteData.GetUpperBound(0) To 0 Step -1

            c = ByteData(i)
            If Not Exclude.Contains(c) Then

                ' Retrieve the lookup array point associated with the character.
                c = IndexOfLookup(c)

                ' Reverse encode the code by the scape random values.
                c = c - Scape0(ScapeIndex0) - Scape1(ScapeIndex1) - Scape2(ScapeIndex2) - Scape3(ScapeIndex3) - Scape4(ScapeIndex4)

                ' Artificially increment the offset by a great number to ensure the subtraction does not go negative.
                c += LookupOffset

                ' Get the correct value.
                c = c Mod LookupMod

                ' This gives the character from the lookup array.
                ByteData(i) = LookupBytes(c)

                ' Move the random offset to it's new position within the five scapes.
                IndexNext()

            End If

        Next

        Return New String(encoding.GetChars(ByteData))

    End Function

    'PRIVATE ***************************************************************
    Private Function IndexOfLookup(ByVal FindByte As Byte) As Integer
        ' Given this (base 256) byte return it's equivalent location in the lookup
        ' string - if it does not exist return 0.

        Dim Position As Integer
        Position = Array.IndexOf(LookupBytes, FindByte)
        If Position < 0 Then
            If StringConvertErrorValue <> "" Then
                StringConvertErrorValue &= vbCrLf
            End If
            StringConvertErrorValue &= "Error: cannot find '" & Chr(FindByte) & "' in lookup."
            Return 0
        Else
            Return Position
        End If

    End Function

    'PRIVATE ***************************************************************
    Private Function GetStringForStringMethod(ByVal StringMethod As String_Method) As String
        ' Return one of the predefined LOOKUP STRINGs as required.

        Select Case StringMethod
            Case String_Method.Alpha
                GetStringForStringMethod = Valid_Alpha_Chars
            Case String_Method.AlphaNumeric
                GetStringForStringMethod = Valid_AlphaNumeric_Chars
            Case String_Method.Filename
                GetStringForStringMethod = Valid_File_Chars
            Case String_Method.Lowercase
                GetStringForStringMethod = Valid_Lowercase_Chars
            Case String_Method.NoQuotes
                GetStringForStringMethod = Valid_NoQuotes_Chars
            Case String_Method.Uppercase
                GetStringForStringMethod = Valid_Uppercase_Chars
            Case String_Method.URL
                GetStringForStringMethod = Valid_URL_Chars
            Case Else
                GetStringForStringMethod = Valid_Ascii_Chars
        End Select

    End Function

    'PRIVATE ***************************************************************
    Private Sub StartItemProgress()
        ' Initialise ItemProgress marker.

        StartTime = Date.Now
        ProgressMarker = Int(DataSize / 100)
        ProgressIndex = 0
        ProgressValue = 0
        RaiseEvent ItemProgress(0, 0)

    End Sub

    'PRIVATE ***************************************************************
    Private Sub ProgressUpdate()
        ' Provide some form of update every 1% block completed.

        ProgressIndex += 1
        If ProgressIndex >= ProgressMarker Then
            ProgressIndex = 0
            ProgressValue += 0.01
            ElapsedTime = Date.Now - StartTime
            TimeTaken = ElapsedTime.TotalSeconds
            TimeRemaining = (TimeTaken / ProgressValue) - TimeTaken
            RaiseEvent ItemProgress(ProgressValue, TimeRemaining)
        End If

    End Sub

End Class
