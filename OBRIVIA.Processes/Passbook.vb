' Builds a pass package as a byte array from the display data given to the constructor. The
' constructor only stores its arguments; generatePassbook reads them together with identifier and
' certificate settings from Config.AppSettings, fills a PassGeneratorRequest, and hands it to
' PassGenerator.Generate. The work runs inside a lambda passed to
' Security.Impersonate.startImpersonation. Any exception raised there or in the cast is logged and
' turned into a Nothing result, so callers must test for Nothing rather than catch.
Imports Passbook.Generator.Fields
Imports PassbookImage = Passbook.Generator.PassbookImage
Imports OBRIVIA.Utilities.General

Namespace OBRIVIA
Public Class Passbook
    ''' <summary>
    ''' Each field holds one constructor argument as passed. Lists and byte arrays are held by
    ''' reference, so changes a caller makes to them after construction show up in later calls to
    ''' generatePassbook.
    ''' </summary>
    Dim sPrimaryField As List(Of KeyValuePair(Of String, String))
    Dim sBgColor As String
    Dim sFgColor As String
    Dim sLColor As String
    Dim sIcon As Byte()
    Dim sDescr As String
    Dim sOrgName As String
    Dim sLogoText As String
    Dim sBarcode As String
    Dim sHeaderField As KeyValuePair(Of String, String)
    Dim sLogo As Byte()
    Dim sSecondaryField As List(Of KeyValuePair(Of String, String))
    Dim sAuxiliaryField As List(Of KeyValuePair(Of String, String))
    Dim sBackField As List(Of KeyValuePair(Of String, String))
    Dim sThumbnail As Byte()

    ''' <summary>
    ''' The first eight arguments are required and the rest are optional. Nothing is validated here,
    ''' so bad or missing values only surface when generatePassbook runs. An omitted HeaderField
    ''' becomes a KeyValuePair whose Key and Value are both Nothing, which generatePassbook treats
    ''' as no header.
    ''' </summary>
    Sub New(PrimaryField As List(Of KeyValuePair(Of String, String)), _
            BackgroundColor As String, _
            ForegroundColor As String, _
            LabelColor As String, _
            Icon As Byte(), _
            Description As String, _
            OrganizationName As String, _
            LogoText As String, _
            Optional Barcode As String = Nothing, _
            Optional HeaderField As KeyValuePair(Of String, String) = Nothing, _
            Optional Logo As Byte() = Nothing, _
            Optional SecondaryField As List(Of KeyValuePair(Of String, String)) = Nothing, _
            Optional AuxiliaryField As List(Of KeyValuePair(Of String, String)) = Nothing, _
            Optional BackField As List(Of KeyValuePair(Of String, String)) = Nothing, _
            Optional Thumbnail As Byte() = Nothing)
        sPrimaryField = PrimaryField
        sBgColor = BackgroundColor
        sFgColor = ForegroundColor
        sLColor = LabelColor
        sIcon = Icon
        sDescr = Description
        sOrgName = OrganizationName
        sLogoText = LogoText
        sBarcode = Barcode
        sHeaderField = HeaderField
        sLogo = Logo
        sSecondaryField = SecondaryField
        sAuxiliaryField = AuxiliaryField
        sBackField = BackField
        sThumbnail = Thumbnail
    End Sub

    ''' <summary>
    ''' Returns the pass bytes, or Nothing when any step fails. Each call gets a fresh serial
    ''' number, so two calls on the same instance yield two distinct passes.
    ''' </summary>
    Public Function generatePassbook() As Byte()
        Dim PassBytes() As Byte

        Dim Impersonate As New Security.Impersonate
        Try
            ' Whatever startImpersonation returns is cast to Byte() with CType; a cast failure is
            ' caught below like any other error.
            PassBytes = CType(Impersonate.startImpersonation( _
                Function()
                    ' A new GUID on every call becomes the pass serial number.
                    Dim iGuid As Guid = Guid.NewGuid()
                    Dim sId As String = iGuid.ToString
                    Dim passGen As New Global.Passbook.Generator.PassGenerator()
                    Dim passOptions As New Global.Passbook.Generator.PassGeneratorRequest()
                    Dim oDataManager As New Data.DataManager
                    ' A single counter numbers every field across the primary, secondary,
                    ' auxiliary and back sections, so field keys stay unique over the whole pass.
                    ' With two primary fields and one secondary field, the keys end in 0, 1 and 2,
                    ' and a header field then takes 3.
                    Dim counter As Integer = 0
                    'TypeIdentifier
                    If Not Util.IsBlank(Config.AppSettings(la.hTypeIdentifier).Value) Then
                        ' The four settings are checked in this order and the first blank one
                        ' throws, so only the first missing setting is reported. No pass data is
                        ' read until all four are present.
                        passOptions.PassTypeIdentifier = Config.AppSettings(la.hTypeIdentifier).Value
                    Else
                        Throw New Exceptions.LocalizedException(la.APPLE_PASSBOOK_TYPEIDENTIFIER, Exceptions.LocalizedException.SeverityTypes.Critical, Nothing)
                    End If
                    'TeamIdentifier
                    If Not Util.IsBlank(Config.AppSettings(la.hTeamIdentifier).Value) Then
                        passOptions.TeamIdentifier = Config.AppSettings(la.hTeamIdentifier).Value
                    Else
                        Throw New Exceptions.LocalizedException(la.APPLE_PASSBOOK_TEAMIDENTIFIER, Exceptions.LocalizedException.SeverityTypes.Critical, Nothing)
                    End If
                    'Certificate
                    If Not Util.IsBlank(Config.AppSettings(la.hCertificate).Value) AndAlso Not Util.IsBlank(Config.AppSettings(la.hCertificatePassword).Value) Then
                        ' The certificate setting is used as a file name and opened with the
                        ' password setting. Both must be non-blank, and a missing file or a wrong
                        ' password throws from the constructor into the catch block.
                        passOptions.PassbookCertificate = New System.Security.Cryptography.X509Certificates.X509Certificate2(Config.AppSettings(la.hCertificate).Value, Config.AppSettings(la.hCertificatePassword).Value)
                    Else
                        Throw New Exceptions.LocalizedException(la.APPLE_PASSBOOK_CERTIFICATE, Exceptions.LocalizedException.SeverityTypes.Critical, Nothing)
                    End If
                    'Apple WWDR CA Certificate.cer
                    If Not Util.IsBlank(Config.AppSettings(la.hAppleWWDRCACertificate).Value) Then
                        passOptions.AppleWWDRCACertificate = New System.Security.Cryptography.X509Certificates.X509Certificate2(Config.AppSettings(la.hAppleWWDRCACertificate).Value)
                    Else
                        Throw New Exceptions.LocalizedException(la.APPLE_PASSBOOK_WWCRCACERT, Exceptions.LocalizedException.SeverityTypes.Critical, Nothing)
                    End If
                    'SerialNumber
                    passOptions.SerialNumber = sId
                    'PrimaryField
                    For Each item As KeyValuePair(Of String, String) In sPrimaryField
                        ' sPrimaryField is iterated without a Nothing check, unlike the optional
                        ' lists below. A Nothing list, key or value throws here, and the method
                        ' then returns Nothing.
                        passOptions.AddPrimaryField(New StandardField(IdLbl & counter.ToString(), item.Key.ToString(), item.Value.ToString()))
                        counter += 1
                    Next
                    'Description
                    passOptions.Description = sDescr
                    'OrganizationName
                    passOptions.OrganizationName = sOrgName
                    'LogoText
                    passOptions.LogoText = sLogoText
                    'BackgroundColor
                    passOptions.BackgroundColor = sBgColor
                    'LabelColor
                    passOptions.LabelColor = sLColor
                    'ForegroundColor
                    passOptions.ForegroundColor = sFgColor
                    'SecondaryField
                    If Not sSecondaryField Is Nothing Then
                        ' Optional lists are skipped when Nothing; an empty list adds no fields
                        ' and leaves the counter unchanged.
                        For Each item As KeyValuePair(Of String, String) In sSecondaryField
                            passOptions.AddSecondaryField(New StandardField(IdLbl & counter.ToString(), item.Key.ToString(), item.Value.ToString()))
                            counter += 1
                        Next
                    End If
                    'AuxiliaryField
                    If Not sAuxiliaryField Is Nothing Then
                        For Each item As KeyValuePair(Of String, String) In sAuxiliaryField
                            passOptions.AddAuxiliaryField(New StandardField(IdLbl & counter.ToString(), item.Key.ToString(), item.Value.ToString()))
                            counter += 1
                        Next
                    End If
                    'BackField
                    If Not sBackField Is Nothing Then
                        For Each item As KeyValuePair(Of String, String) In sBackField
                            passOptions.AddBackField(New StandardField(IdLbl & counter.ToString(), item.Key.ToString(), item.Value.ToString()))
                            counter += 1
                        Next
                    End If
                    'Icon
                    passOptions.Images.Add(PassbookImage.Icon, sIcon)
                    ' The same icon bytes fill the standard, 2x and 3x slots, so no scaled copies
                    ' are made; the logo and thumbnail below follow the same pattern.
                    passOptions.Images.Add(PassbookImage.Icon2x, sIcon)
                    passOptions.Images.Add(PassbookImage.Icon3x, sIcon)
                    'Barcode
                    If Not Util.IsBlank(sBarcode) Then
                        ' A barcode is added only for a non-blank string, and always in QR format.
                        passOptions.AddBarcode(BarcodeType.PKBarcodeFormatQR, sBarcode, la.Passbook_BarcodeAltText)
                    End If
                    'HeaderField
                    If Not sHeaderField.Key Is Nothing AndAlso Not sHeaderField.Value Is Nothing Then
                        ' The header reuses the counter's final value without incrementing it. It
                        ' is added only when both Key and Value are set.
                        passOptions.AddHeaderField(New StandardField(IdLbl & counter.ToString(), sHeaderField.Key.ToString(), sHeaderField.Value.ToString()))
                    End If
                    'Logo
                    If Not Util.IsBlank(sLogo) Then
                        ' Logo and thumbnail are optional: Util.IsBlank decides on the byte
                        ' arrays, and they are added only when it reports them non-blank.
                        passOptions.Images.Add(PassbookImage.Logo, sLogo)
                        passOptions.Images.Add(PassbookImage.Logo2x, sLogo)
                        passOptions.Images.Add(PassbookImage.Logo3x, sLogo)
                    End If
                    'Thumbnail
                    If Not Util.IsBlank(sThumbnail) Then
                        passOptions.Images.Add(PassbookImage.Thumbnail, sThumbnail)
                        passOptions.Images.Add(PassbookImage.Thumbnail2x, sThumbnail)
                        passOptions.Images.Add(PassbookImage.Thumbnail3x, sThumbnail)
                    End If
                    Return passGen.Generate(passOptions)
                End Function), Byte())
        Catch ex As Exception
            ' Every exception is logged here, including the localized ones thrown for missing
            ' settings, and the caller still gets Nothing.
            Util.LogEvent(ex.ToString(), EventLogEntryType.Error, "Passbook")
            PassBytes = Nothing
        End Try

        Return PassBytes
    End Function
End Class
End Namespace
