''' <summary>
''' Checks the service with xUnit facts: the Info value, PDFInfo with and without content, test()
''' reading a fixed sample path, and the helper's ReadFile. Console output is captured so the log
''' lines around loading and unloading the certificate handler can be checked.
''' </summary>
Public Class SelravioServiceTests
    ''' <summary>
    ''' Runs the action with Console.Out swapped for a StringWriter, and the Finally restores the
    ''' earlier writer even if run throws, so later tests write to the real output.
    ''' </summary>
    Private Shared Function LoggedWhile(ByVal run As Action) As String
        Dim log As New StringWriter()
        Dim before As TextWriter = Console.Out
        Console.SetOut(log)
        Try
            run()
        Finally
            Console.SetOut(before)
        End Try
        Return log.ToString()
    End Function

    <Fact>
    Public Sub InfoAnswersOne()
        Assert.Equal(1L, New CyleRen.SelravioService().Info())
    End Sub

    <Fact>
    Public Sub PDFInfoLoadsTheHandlerAndFindsNoSignatureWithoutLicence()
        Dim answer As CyleRen.SelravioService.PDFSignatures = Nothing
        ' Counting temp .pdf files before and after shows the call leaves no additional one
        ' behind.
        Dim tempPDFs As Integer = Directory.GetFiles(Path.GetTempPath(), "*.pdf").Length
        Dim log As String = LoggedWhile(Sub() answer = New CyleRen.SelravioService().PDFInfo(New Byte() {37, 80, 68, 70}, True, True, True))
        Assert.Contains("aloahacerthandler.lib loaded from .NET", log)
        Assert.Contains("Unloading aloahacerthandler.lib", log)
        Assert.Equal(tempPDFs, Directory.GetFiles(Path.GetTempPath(), "*.pdf").Length)
        ' With LicensedUser at 0 no signature is found, so the count is zero and the list is empty
        ' but not Nothing.
        Assert.Equal(0L, answer.SignatureCount)
        Assert.Empty(answer.CertificatesHEX)
    End Sub

    <Fact>
    Public Sub PDFInfoWithoutContentLeavesTheCertificatesOut()
        Dim answer = New CyleRen.SelravioService().PDFInfo(Nothing, True, True, True)
        Assert.Equal(0L, answer.SignatureCount)
        ' Without content the list stays Nothing, unlike the empty list above.
        Assert.Null(answer.CertificatesHEX)
    End Sub

    <Fact>
    Public Sub TestRunsPDFInfoOnTheSampleFileOrAnswersTheDefault()
        Dim sample As String = "c:\test.pdf"
        ' Before the sample file exists, test() answers a default whose CertificatesHEX is
        ' Nothing.
        Assert.Null(New CyleRen.SelravioService().test().CertificatesHEX)
        File.WriteAllBytes(sample, New Byte() {37, 80, 68, 70})
        Try
            Dim answer = New CyleRen.SelravioService().test()
            Assert.Equal(0L, answer.SignatureCount)
            Assert.Empty(answer.CertificatesHEX)
        Finally
            ' Deleting the sample keeps the first assertion true on the next run.
            File.Delete(sample)
        End Try
    End Sub

    <Fact>
    Public Sub ReadFileReturnsExactlyTheFileBytes()
        Dim path As String = IO.Path.GetTempFileName()
        Try
            Dim bytes As Byte() = Nothing
            File.WriteAllBytes(path, New Byte() {1, 2, 3})
            Assert.True(CyleRen.SelravioHelper.ReadFile(path, bytes))
            Assert.Equal(New Byte() {1, 2, 3}, bytes)
            ' An empty file must still succeed and give an empty array.
            File.WriteAllBytes(path, New Byte() {})
            Assert.True(CyleRen.SelravioHelper.ReadFile(path, bytes))
            Assert.Empty(bytes)
        Finally
            File.Delete(path)
        End Try
    End Sub
End Class
