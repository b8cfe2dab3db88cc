Imports System.Web
Imports System.Web.Services


<Microsoft.VisualBasic.ComClass("4ac9a168-6560-4eca-8e80-21331ba7ed70", "d71b4eb3-9fd2-45c5-a23d-ed9e055b1a8e", "2826255f-5a3c-4d6f-bf10-27da8dab2f21")> _
Public Class SignaturValidator
    ''' <summary>
    ''' These three constants repeat the GUIDs given to the ComClass attribute above, which fix the
    ''' class, interface and events identities seen by COM clients, so the two places must be
    ''' changed together.
    ''' </summary>
    Public Const ClassId As String = "4ac9a168-6560-4eca-8e80-21331ba7ed70"
    Public Const InterfaceId As String = "d71b4eb3-9fd2-45c5-a23d-ed9e055b1a8e"
    Public Const EventsId As String = "2826255f-5a3c-4d6f-bf10-27da8dab2f21"

    ''' <summary>
    ''' Holds one certificate of a signature chain. The revocation fields stay empty when their
    ''' check was not requested, and become "unknown" when the handler call for that check raised an
    ''' error.
    ''' </summary>
    Public Structure CertificateAttributes
        Dim SubjectName As String
        Dim Serialnumber As String
        Dim IssuerName As String
        Dim Thumbprint As String
        Dim ValidFromDate As String
        Dim ValidToDate As String
        Dim OfflineCheckResult As String
        Dim OfflineRevoked As String
        Dim OnlineCheckResult As String
        Dim OnlineRevoked As String
        Dim IsOfflineRevokation As Boolean
        Dim OSCPResult As String
        Dim OSCPResonseCert As String
    End Structure
    ''' <summary>
    ''' Holds one signature. Count is the number of hex entries in Chain, and CertAttributes is
    ''' filled index by index from Chain by FillCertProperties.
    ''' </summary>
    Public Structure Certificates
        Dim Count As Long
        Dim Chain() As String
        Dim CertAttributes() As CertificateAttributes
    End Structure
    ''' <summary>
    ''' Replaced as a whole on every LoadPDFDocument call, so its results always come from the last
    ''' document loaded; CertificateCounter is set to its length at the same time.
    ''' </summary>
    Public PDFCertificates() As Certificates
    Public CertificateCounter As Long
    ''' <summary>
    ''' Caches the handler's LicensedUser value so that, once it is above 24, later loads do not
    ''' query the handler again.
    ''' </summary>
    Private LastLicensedUser As Long
    ''' <summary>
    ''' Late-bound handle to the external certificate handler, so every member call on it is
    ''' resolved at run time.
    ''' </summary>
    Private SelravioSignatureValidator As Object
    Private SelravioSignatureValidatorLoaded As Boolean

    Public Sub New()
        ' Errors never escape the constructor; each step checks Err.Number instead, and a failed
        ' creation is retried lazily by ValidatorLoaded.
        On Error Resume Next
        SelravioSignatureValidatorLoaded = False
        Err.Clear()
        SelravioSignatureValidator = CreateObject("aloahacerthandler.lib")
        If Err.Number = 0 Then
            ' If reading info fails, Resume Next continues inside this block with Err still set,
            ' so the nested check below is what keeps the flag False in that case.
            If SelravioSignatureValidator.info > 0 Then
                If Err.Number = 0 Then
                    SelravioSignatureValidatorLoaded = True
                    SelravioSignatureValidator.logge("aloahacerthandler.lib loaded from .NET")
                End If
            End If
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Drops the handler reference; the next LoadPDFDocument recreates it through ValidatorLoaded.
    ''' </summary>
    Public Sub UnloadValidator()
        On Error Resume Next
        If SelravioSignatureValidatorLoaded = True Then
            SelravioSignatureValidator.logge("Unloading aloahacerthandler.lib loaded from .NET")
            SelravioSignatureValidatorLoaded = False
            SelravioSignatureValidator = Nothing
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Returns True at once when the handler is already loaded; otherwise it repeats the
    ''' constructor's creation and info test and reports whether they succeeded.
    ''' </summary>
    Private Function ValidatorLoaded() As Boolean
        On Error Resume Next
        If SelravioSignatureValidatorLoaded = False Then
            SelravioSignatureValidator = CreateObject("aloahacerthandler.lib")
            If Err.Number = 0 Then
                If SelravioSignatureValidator.info > 0 Then
                    If Err.Number = 0 Then
                        SelravioSignatureValidatorLoaded = True
                        SelravioSignatureValidator.logge("aloahacerthandler.lib loaded from .NET")
                        Return True
                    Else
                        SelravioSignatureValidatorLoaded = False
                        Return False
                    End If
                Else
                    SelravioSignatureValidatorLoaded = False
                    Return False
                End If
            Else
                SelravioSignatureValidatorLoaded = False
                Return False
            End If
        Else
            SelravioSignatureValidatorLoaded = True
            Return True
        End If
        Err.Clear()
    End Function
    ''' <summary>
    ''' Reads the hex certificate chain of each signature and builds PDFCertificates from them,
    ''' running the requested revocation checks for every certificate through FillCertProperties.
    ''' </summary>
    Public Function LoadPDFDocument(ByVal DocumentPath As String, ByVal Online As Boolean, ByVal Offline As Boolean, ByVal OSCP As Boolean) As Boolean
        On Error Resume Next
        ' Has 101 slots, but the scan below fills at most indices 0 to 98.
        Dim tmpPDFCertificates(100) As Certificates
        Dim ReturnValue As Boolean
        Dim i As Long
        Dim tmpSignatureCounter As Long
        Dim tmpPDFCertificatesFinal() As Certificates

        ReturnValue = False
        tmpSignatureCounter = 0
        Err.Clear()
        If DocumentPath <> "" And ValidatorLoaded() = True Then
            ' Asks the handler only while the cached value is below 24; a value above 24 stays
            ' cached and lets the load proceed.
            If LastLicensedUser < 24 Then
                LastLicensedUser = SelravioSignatureValidator.LicensedUser
            End If
            If LastLicensedUser > 24 Then
                If System.IO.File.Exists(DocumentPath) = True Then
                    SelravioSignatureValidator.logge("Going to load: " & DocumentPath)
                    SelravioSignatureValidator.LoadPDFDocument(DocumentPath)
                    ' The handler numbers signatures from 1, so signature i is stored at index i -
                    ' 1. The scan stops at the first signature with an empty first chain entry or
                    ' at the first error, so a gap ends it early.
                    For i = 1 To 99
                        Err.Clear()
                        SelravioSignatureValidator.logge("Going to extract Certificates for Signature: " & CStr(i))
                        Dim tmpSignatureHexChain As String() = SelravioSignatureValidator.DocumentCertChainHEX(i)
                        ' When the handler call fails, Resume Next goes on into this block with
                        ' Err set, and the inner Err check ends the scan.
                        If tmpSignatureHexChain(0) <> "" Then
                            If Err.Number = 0 Then
                                SelravioSignatureValidator.logge("Got SignatureHEXChain for Signature: " & CStr(i))
                                tmpPDFCertificates(i - 1).Chain = tmpSignatureHexChain
                                ' After a full run this holds the number of the last signature
                                ' read. For example, with three signatures the loop stops at i = 4
                                ' and the counter is 3.
                                tmpSignatureCounter = i
                            Else
                                SelravioSignatureValidator.logge("No more SignatureHEXChain in: " & CStr(i))
                                Exit For
                            End If
                        Else
                            SelravioSignatureValidator.logge("No more SignatureHEXChain in: " & CStr(i))
                            Exit For
                        End If
                    Next i
                End If
            Else
                tmpSignatureCounter = 0
            End If
        Else
            tmpSignatureCounter = 0
        End If

        ' Copies only the signatures that were read into a tightly sized array. When none were
        ' read, a zero-length array is stored, so callers get an empty array rather than Nothing.
        If tmpSignatureCounter > 0 Then
            SelravioSignatureValidator.logge("Assembling Object")
            CertificateCounter = tmpSignatureCounter
            ReDim tmpPDFCertificatesFinal(tmpSignatureCounter - 1)
            For i = 0 To tmpSignatureCounter - 1
                ' UBound is the last index, so a chain of three hex strings gives UBound 2 and
                ' Count 3.
                tmpPDFCertificatesFinal(i).Count = UBound(tmpPDFCertificates(i).Chain) + 1
                tmpPDFCertificatesFinal(i).Chain = tmpPDFCertificates(i).Chain
                ' FillCertProperties takes Offline before Online, and this call passes them in
                ' that order.
                tmpPDFCertificatesFinal(i).CertAttributes = FillCertProperties(i, tmpPDFCertificatesFinal(i).Chain, Offline, Online, OSCP)
            Next
            ' Replaces the previous document's results only after every signature has been
            ' processed.
            PDFCertificates = tmpPDFCertificatesFinal
            ReturnValue = True
            SelravioSignatureValidator.logge("Assembling Object ready")
        Else
            CertificateCounter = 0
            ' Declaring an upper bound of -1 yields an array with no elements.
            Dim tmpPDFCertificatesNull(tmpSignatureCounter - 1) As Certificates
            PDFCertificates = tmpPDFCertificatesNull
        End If
        Err.Clear()
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Reads the attributes of each hex certificate in one chain and, for each of Offline, Online
    ''' and OSCP that is True, runs that check. It returns one entry per chain position.
    ''' ChainCounter is used only in the log text.
    ''' </summary>
    Private Function FillCertProperties(ByVal ChainCounter As Long, ByVal CertChain() As String, ByVal Offline As Boolean, ByVal Online As Boolean, ByVal OSCP As Boolean) As CertificateAttributes()
        On Error Resume Next
        ' One structure is reused for every certificate and copied into the result array at the
        ' end of each pass.
        Dim CertAttributes As CertificateAttributes
        ' Sized to match the chain, so the index j of a certificate is also its index in the
        ' result.
        Dim tmpCertAttributes(UBound(CertChain)) As CertificateAttributes
        SelravioSignatureValidator.logge("Going to fill CertProperties for: " & CStr(ChainCounter + 1))
        Dim tmpCertCount As Long = 0
        Dim j As Long
        Dim HexCertChainString As String = ""
        If CertChain(0) <> "" Then
            If Err.Number = 0 Then
                tmpCertCount = UBound(CertChain)
                If Err.Number = 0 Then
                    For j = 0 To tmpCertCount
                        HexCertChainString = CertChain(j)
                        If HexCertChainString <> "" And Err.Number = 0 Then
                            ' This call returns the serial number. The property reads that follow
                            ' come after it and are stored as the attributes of this same
                            ' certificate.
                            CertAttributes.Serialnumber = SelravioSignatureValidator.ReturnCertificateAttributes(HexCertChainString)
                            CertAttributes.SubjectName = SelravioSignatureValidator.SubjectName
                            CertAttributes.IssuerName = SelravioSignatureValidator.IssuerName
                            CertAttributes.Thumbprint = SelravioSignatureValidator.Thumbprint
                            CertAttributes.ValidFromDate = SelravioSignatureValidator.ValidFromDate
                            CertAttributes.ValidToDate = SelravioSignatureValidator.ValidToDate
                            CertAttributes.OfflineRevoked = ""
                            CertAttributes.OnlineRevoked = ""
                            CertAttributes.OSCPResult = ""
                            CertAttributes.IsOfflineRevokation = False
                            SelravioSignatureValidator.logge("Subject: " & CertAttributes.SubjectName)
                            If Offline = True Then
                                SelravioSignatureValidator.logge("Going to do offline check")
                                Err.Clear()
                                ' CheckCRL with False runs the offline list check and with True
                                ' the online one; both use the same CheckResult and
                                ' IsOfflineRevokation properties for their details.
                                CertAttributes.OfflineRevoked = SelravioSignatureValidator.CheckCRL(HexCertChainString, False)
                                If Err.Number = 0 Then
                                    CertAttributes.OfflineCheckResult = SelravioSignatureValidator.CheckResult
                                    CertAttributes.IsOfflineRevokation = SelravioSignatureValidator.IsOfflineRevokation
                                End If
                                ' Any error from the check or from reading its results marks the
                                ' revocation state "unknown" and clears the result text.
                                If Err.Number <> 0 Then
                                    SelravioSignatureValidator.logge("Offline check failed: " & Err.Description)
                                    CertAttributes.OfflineRevoked = "unknown"
                                    CertAttributes.OfflineCheckResult = ""
                                    Err.Clear()
                                End If
                            Else
                                CertAttributes.OfflineRevoked = ""
                                CertAttributes.OfflineCheckResult = ""
                            End If
                            If Online = True Then
                                SelravioSignatureValidator.logge("Going to do online check")
                                Err.Clear()
                                CertAttributes.OnlineRevoked = SelravioSignatureValidator.CheckCRL(HexCertChainString, True)
                                If Err.Number = 0 Then
                                    CertAttributes.OnlineCheckResult = SelravioSignatureValidator.CheckResult
                                    ' A True value from the offline check is kept; the online
                                    ' check can only turn the flag on, never back off.
                                    If CertAttributes.IsOfflineRevokation = False Then
                                        CertAttributes.IsOfflineRevokation = SelravioSignatureValidator.IsOfflineRevokation
                                    End If
                                End If
                                If Err.Number <> 0 Then
                                    SelravioSignatureValidator.logge("Online check failed: " & Err.Description)
                                    CertAttributes.OnlineRevoked = "unknown"
                                    CertAttributes.OnlineCheckResult = ""
                                    Err.Clear()
                                End If
                            Else
                                CertAttributes.OnlineRevoked = ""
                                CertAttributes.OnlineCheckResult = ""
                            End If
                            If OSCP = True Then
                                SelravioSignatureValidator.logge("Going to do OSCP check")
                                Err.Clear()
                                CertAttributes.OSCPResult = SelravioSignatureValidator.CheckOSCP(HexCertChainString)
                                If Err.Number = 0 Then
                                    CertAttributes.OSCPResonseCert = SelravioSignatureValidator.OSCPResonseCert
                                End If
                                If Err.Number <> 0 Then
                                    SelravioSignatureValidator.logge("OSCP check failed: " & Err.Description)
                                    CertAttributes.OSCPResonseCert = ""
                                    Err.Clear()
                                End If
                                ' Without a response certificate the OSCP result is forced to
                                ' "unknown", even when CheckOSCP returned text. For example, a
                                ' failed response-certificate read sets OSCPResonseCert to ""
                                ' here, and the result becomes "unknown".
                                If CertAttributes.OSCPResonseCert = "" Then
                                    CertAttributes.OSCPResult = "unknown"
                                End If
                            Else
                                CertAttributes.OSCPResult = ""
                                CertAttributes.OSCPResonseCert = ""
                            End If
                            tmpCertAttributes(j) = CertAttributes
                        Else
                            ' An empty hex entry ends the chain. The slots after it keep their
                            ' default values, with Nothing strings and False flags.
                            Exit For
                        End If
                    Next
                    SelravioSignatureValidator.logge("Leaving FillCertProperties")
                    Return tmpCertAttributes
                End If
            Else
                SelravioSignatureValidator.logge("HexCertChain empty")
            End If
        Else
            SelravioSignatureValidator.logge("HexCertChain empty")
        End If
        ' This is reached only when the chain is empty or its bounds could not be read, so no
        ' array is returned and the caller's CertAttributes stays Nothing.
        SelravioSignatureValidator.logge("Leaving FillCertProperties")
        Err.Clear()
    End Function

    ''' <summary>
    ''' Returns the array held in PDFCertificates itself, not a copy, so changes made through either
    ''' name affect the same data.
    ''' </summary>
    Public ReadOnly Property PDFDocumentSignatures() As Certificates()
        Get
            PDFDocumentSignatures = PDFCertificates
        End Get
    End Property
End Class
