Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Math
Imports System.Web
Imports System.Resources
Imports System.Web.Mail
Imports System.IO
Imports System.Reflection
<System.Web.Services.WebService(Namespace:="http://CyleRen/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class SelravioService
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' Public fields of this structure are what the ASMX runtime serializes back to the caller, so
    ''' renaming or retyping them changes the service's XML contract.
    ''' </summary>
    Public Structure PDFSignatures
        ''' <summary>
        ''' Filled from the validator's CertificateCounter; zero means either no signatures were
        ''' found or the upload never reached the validator.
        ''' </summary>
        Public SignatureCount As Long
        Public CertificatesHEX As SignaturValidator.Certificates()
    End Structure
    ''' <summary>
    ''' Instance field shared by PDFInfo's steps; it is reset to zero signatures at the start of
    ''' each PDFInfo call.
    ''' </summary>
    Private DocumentInfo As PDFSignatures

    ''' <summary>
    ''' One-element byte array, created in the constructor and set to zero in test before being
    ''' handed to ReadFile.
    ''' </summary>
    Private NullByte As Byte()

    Sub New()
        MyBase.New()
        ReDim NullByte(0)

    End Sub

    ''' <summary>
    ''' Always returns 1 and touches no state, so a caller gets a fixed reply without sending a
    ''' document.
    ''' </summary>
    <WebMethod()> _
    Public Function Info() As Long
        Return 1
    End Function
    <WebMethod()> _
    Public Function PDFInfo(ByVal PDFContent As Byte(), ByVal OfflineCheck As Boolean, ByVal OnlineCheck As Boolean, ByVal OSCP As Boolean) As PDFSignatures
        Dim Validator As New SignaturValidator
        DocumentInfo.SignatureCount = 0

        'Now we are trying to save the PDFContent into a temp file

        SelravioHelper.TempFileExtension = ".pdf"
        ' Structures are copied on assignment, so this keeps a snapshot with SignatureCount zero
        ' that is returned when the temp file cannot be written or found.
        Dim EmptyResult = DocumentInfo
        ' Returns the full path of the written file, or an empty string when no writable folder
        ' was found or the write failed.
        Dim strPDFFile As String = SelravioHelper.SaveToTemp(PDFContent)
        If strPDFFile <> "" Then
            ' Now we have to verify the temp file, if it is realy created

            If System.IO.File.Exists(strPDFFile) Then

                ' The flags are passed by position as online, offline, then status query, an order
                ' different from this method's own parameter list.
                Validator.LoadPDFDocument(strPDFFile, OnlineCheck, OfflineCheck, OSCP)
                DocumentInfo.SignatureCount = Validator.CertificateCounter
                DocumentInfo.CertificatesHEX = Validator.PDFDocumentSignatures
                ' On success the validator is unloaded and the temp file removed before returning.
                Validator.UnloadValidator()
                System.IO.File.Delete(strPDFFile)
                Return (DocumentInfo)

            End If
        End If

        Validator.UnloadValidator()
        Validator = Nothing
        Return (EmptyResult)

    End Function
    <WebMethod()> _
    Public Function test() As PDFSignatures
        ' Any runtime error on the following lines is skipped and execution moves to the next
        ' statement.
        On Error Resume Next
        NullByte(0) = 0
        Dim Signatures As PDFSignatures
        Dim SampleContent = NullByte
        Dim SampleFilePath As String = "c:\blabla.signed.pdf"
        ' Each assignment overwrites the last, so only the final path is read.
        SampleFilePath = "c:\3sign.pdf"
        SampleFilePath = "c:\test.pdf"
        If SelravioHelper.ReadFile(SampleFilePath, SampleContent) Then
            ' Runs with the offline and status-query checks on and the online check off.
            Signatures = PDFInfo(SampleContent, True, False, True)
            Return (Signatures)
        Else
            ' For a structure return type this yields a default value with SignatureCount zero and
            ' no certificates.
            Return Nothing
        End If


    End Function


End Class
Module SelravioHelper

    ''' <summary>
    ''' Caches the folder chosen by TempFilePath; it is re-evaluated only while it is empty, and
    ''' SaveToTemp's local of the same name hides it there.
    ''' </summary>
    Private SaveFilePath As String
    ''' <summary>
    ''' Module fields are shared by every request in the process; an empty value falls back to
    ''' ".pdf" in both SaveToTemp and CanWriteToFolder.
    ''' </summary>
    Public TempFileExtension As String

    ''' <summary>
    ''' The name is the folder, then a new GUID, then the extension, e.g. the temp folder plus a
    ''' GUID plus ".pdf", and the file's existence is checked again after writing.
    ''' </summary>
    Public Function SaveToTemp(ByVal Content As Byte()) As String
        Dim SaveFilePath As String = SelravioHelper.TempFilePath
        Dim TemporaryFileName As String = TMPFileName()

        If TempFileExtension = "" Then TempFileExtension = ".pdf"

        If (SaveFilePath <> "") And (TemporaryFileName <> "") Then
            If SaveFile(SaveFilePath & TemporaryFileName & TempFileExtension, Content) Then
                If IO.File.Exists(SaveFilePath & TemporaryFileName & TempFileExtension) Then
                    Return SaveFilePath & TemporaryFileName & TempFileExtension
                Else
                    Return ""
                End If
            Else
                ' A failed write may leave a partial file behind, so it is removed before
                ' reporting failure.
                If IO.File.Exists(SaveFilePath & TemporaryFileName & TempFileExtension) Then
                    IO.File.Delete(SaveFilePath & TemporaryFileName & TempFileExtension)
                End If
                Return ""
            End If
        Else
            Return ""
        End If

    End Function
    ''' <summary>
    ''' FileMode.Create truncates or replaces an existing file. Any exception, including a Nothing
    ''' Content, is written to the console and turned into False, and the stream is closed in
    ''' Finally either way.
    ''' </summary>
    Public Function SaveFile(ByVal Name As String, ByVal Content As Byte()) As Boolean
        Dim oWriteStream As System.IO.FileStream = Nothing
        Try
            oWriteStream = IO.File.Open(Name, FileMode.Create, FileAccess.Write)
            oWriteStream.Write(Content, 0, Content.Length)
            oWriteStream.Flush()

            Return True
        Catch ex As Exception
            Console.WriteLine("Exception: " + ex.ToString())
            Return False
        Finally
            If oWriteStream IsNot Nothing Then oWriteStream.Close()

        End Try
    End Function
    Public ReadOnly Property TempFilePath() As String
        Get
            ' First choice is the system temp folder, kept only if a probe file can be written and
            ' deleted there.
            If SaveFilePath = "" Then
                SaveFilePath = System.IO.Path.GetTempPath
                If (Not SaveFilePath.EndsWith("\")) Then SaveFilePath = SaveFilePath & "\"
                If CanWriteToFolder(SaveFilePath) = False Then
                    SaveFilePath = ""
                End If
            End If
            ' Fallback: the folder of the executing assembly plus a "tmp" subfolder, e.g. a
            ' CodeBase that resolves to C:\app\bin\lib.dll gives C:\app\bin\tmp\.
            If SaveFilePath = "" Then
                SaveFilePath = System.Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase.ToString
                ' LocalPath turns the file URI into an ordinary file-system path.
                SaveFilePath = New Uri(SaveFilePath).LocalPath
                Dim fileName As String

                If (Not SaveFilePath.EndsWith("\")) And (Not SaveFilePath.EndsWith("/")) And File.Exists(SaveFilePath) Then
                    If SaveFilePath.Contains("\") Then
                        ' The last segment after splitting is the file name, which is cut from the
                        ' end to leave the folder.
                        fileName = Split(SaveFilePath, "\")(UBound(Split(SaveFilePath, "\"), 1))
                        If fileName <> "" Then

                            SaveFilePath = Left(SaveFilePath, Len(SaveFilePath) - Len(fileName))
                            If (Not SaveFilePath.EndsWith("\")) Then SaveFilePath = SaveFilePath & "\"
                            SaveFilePath = SaveFilePath & "tmp\"
                            ' CreateDirectory does nothing if the folder already exists.
                            IO.Directory.CreateDirectory(SaveFilePath)
                            If CanWriteToFolder(SaveFilePath) = False Then
                                SaveFilePath = ""
                            End If
                        Else
                            SaveFilePath = ""
                        End If
                    ElseIf SaveFilePath.Contains("/") Then
                        fileName = Split(SaveFilePath, "/")(UBound(Split(SaveFilePath, "/"), 1))
                        If fileName <> "" Then

                            SaveFilePath = Left(SaveFilePath, Len(SaveFilePath) - Len(fileName))
                            If (Not SaveFilePath.EndsWith("/")) Then SaveFilePath = SaveFilePath & "/"
                            SaveFilePath = SaveFilePath & "tmp/"
                            IO.Directory.CreateDirectory(SaveFilePath)
                            If CanWriteToFolder(SaveFilePath) = False Then
                                SaveFilePath = ""
                            End If
                        Else
                            SaveFilePath = ""
                        End If
                    Else
                        SaveFilePath = ""
                    End If

                    If (SaveFilePath <> "") And (Not SaveFilePath.EndsWith("\")) Then SaveFilePath = SaveFilePath & "\"

                End If
            End If

            If SaveFilePath <> "" Then
                If (Not SaveFilePath.EndsWith("\")) Then SaveFilePath = SaveFilePath & "\"
            End If
            Return SaveFilePath
        End Get
    End Property
    ''' <summary>
    ''' Probes writability by saving a one-byte file with a fresh GUID name and deleting it again;
    ''' any step that fails yields False.
    ''' </summary>
    Private Function CanWriteToFolder(ByVal FilePathStr As String) As Boolean
        Dim NullByte(0) As Byte
        Dim TempFileName As String
        NullByte(0) = 0
        TempFileName = TMPFileName()
        If TempFileExtension = "" Then TempFileExtension = ".pdf"
        If (FilePathStr <> "") And (TempFileName <> "") Then
            TempFileName = TempFileName & TempFileExtension
            If Not FilePathStr.EndsWith("\") Then FilePathStr = FilePathStr & "\"
            If SaveFile(FilePathStr & TempFileName, NullByte) Then
                If IO.File.Exists(FilePathStr & TempFileName) Then
                    System.IO.File.Delete(FilePathStr & TempFileName)
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    Private Function TMPFileName() As String
        Dim newGuid As Guid = Guid.NewGuid()
        ' A GUID in its default hyphenated form, 36 characters, so concurrent requests get
        ' distinct names.
        Return newGuid.ToString
    End Function
    ''' <summary>
    ''' The return value is True when the file was read; FileBytes is first set to a single zero
    ''' byte so callers never receive Nothing.
    ''' </summary>
    Public Function ReadFile(ByVal FilePathToRead As String, ByRef FileBytes As Byte()) As Boolean

        Dim nextByte As Integer = 0
        Dim Index As Long = 0
        Dim FileWasRead As Boolean = False
        Dim MyNullbyte As Byte() = New Byte(0) {}

        MyNullbyte(0) = 0
        FileBytes = MyNullbyte

        If IO.File.Exists(FilePathToRead) Then
            Try
                Dim oReadStream As System.IO.FileStream = IO.File.OpenRead(FilePathToRead)
                ' The bound given is the upper index, so Length - 1 gives exactly Length elements:
                ' a 3-byte file yields 3 bytes, and an empty file an empty array.
                Dim buffer As Byte() = New Byte(CInt(oReadStream.Length) - 1) {}
                ' Reads one byte at a time until ReadByte reports end of stream with -1.
                While (nextByte <> -1)
                    nextByte = oReadStream.ReadByte()
                    If nextByte <> -1 Then buffer(CInt(Index)) = CByte(nextByte)
                    Index = Index + 1
                End While
                FileBytes = buffer
                oReadStream.Close()
                FileWasRead = True
            Catch ex As IO.IOException
                FileWasRead = False
            End Try

        Else
        End If
        Return FileWasRead
    End Function
    Public Structure Certificates
        Public Chain As String()
    End Structure


End Module
