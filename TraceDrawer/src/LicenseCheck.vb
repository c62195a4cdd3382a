' Checks license strings and lists the codes that the check accepts. CheckLicenseString accepts
' two fixed keys for factory and demo mode. Otherwise it decodes an eight-character body after the
' "<LTV-" prefix: three letters map through substitution alphabets to a day count whose parity
' marks a time limit, one letter gives the company, one must equal a derived check letter, and
' three must satisfy checksum equations. CreateLicenseString solves those equations for every
' date-letter triple, runs each code back through CheckLicenseString and writes the result to a
' text file the user chooses.
Imports System.IO
''' <summary>
''' Licensing class. Wrapper for CheckLicenseString function
''' </summary>
Public Class LicenseCheck
    ''' <summary> Enumeration of different possible types of companies </summary>
    Public Enum CompanyIdentification
        ''' <summary>
        ''' Values run 0 to 11 in declaration order, and the explicit 5 matches the implicit
        ''' position. CheckLicenseString takes a code's first character minus 67 as this value, so 0
        ''' is 'C' and 11 is 'N'; any other character is rejected.
        ''' </summary>
        Gartelor
        TAB
        Braverix
        Jalsanix
        TaldaVex
        InteractionMap = 5
        XPR36
        ralretro
        LFC
        ReversedKinetics
        Garvanor
        New2
    End Enum
    ''' <summary> Enumeration of software type </summary>
    Public Enum SoftwareIdentification
        TraceDrawer1_1
        LigandTracer1_1
    End Enum
    ''' <summary> Enumeration of possible software modes </summary>
    Public Enum SoftwareMode
        FactoryMode
        DemoMode
        StandardMode
    End Enum
    ''' <summary>
    ''' Enumeration of possible license status. Normal to be OK unless expired. 
    ''' Invalid should never occur, but is included to avoid loosely randomly created software keys 
    ''' </summary>
    Public Enum LicenseStatus
        OK
        Invalid
        Expired
    End Enum

    ''' <summary>
    ''' Both keys are compared by exact, case-sensitive equality before any decoding, so they need
    ''' not follow the "&lt;LTV-" layout or the checksum.
    ''' </summary>
    Private Const _KEY_DEMO As String = "<RCC-DEMONOW>"
    Private Const _KEY_FACTORY As String = "<RCC-KAMMNFK>"

    ''' <summary>
    ''' Friend, so only code in the same assembly can read it; CheckLicenseString treats this key as
    ''' factory mode with no expiry.
    ''' </summary>
    Friend Shared ReadOnly Property GetMasterKey() As String
        Get
            Return _KEY_FACTORY
        End Get
    End Property

    ''' <summary> 
    ''' Checks a license string.
    ''' </summary>
    ''' <param name="licenseString"> License code to check </param>
    ''' <param name="companyIdenti"> Company code to check for</param>
    ''' <param name="timeLimited"> Time limited or unlimited variant</param>
    ''' <param name="expiryDate"> Expiry date (passed if time limited variant)</param>
    ''' <param name="swMode"> Software mode </param>
    ''' <param name="errorMsg">Error message if status is Invalid </param>
    ''' <returns>  LicenseStatus enumeration </returns>
    ''' <remarks>  Fails if licenseString is nothing </remarks>
    ''' 
    Public Shared Function CheckLicenseString(ByVal licenseString As String, ByRef companyIdenti As CompanyIdentification, ByRef timeLimited As Boolean, ByRef expiryDate As Date, ByRef swMode As SoftwareMode, ByRef errorMsg As String) As LicenseStatus
        ' It checks if a valid license code has been entered. The license code corresponds to a 
        ' given company and may carry an expiration date.
        ' Only time-limited license codes result in creation of an expiry date different from Date.MaxValue.
        Dim cs1ln As Integer
        Dim cs2ln As Integer
        Dim cs3ln As Integer
        Dim timeCodeMidLetter As Integer
        Dim timeCodeStartLetter As Integer
        Dim timeCodeEndLetter As Integer
        Dim num As Integer
        Dim licenseYear As Integer
        Dim licenseMonth As Integer
        Dim licenseDay As Integer
        Dim licenseCompany As Integer
        Dim cp1 As Integer
        Dim cp2 As Integer
        Dim cp3 As Integer
        Dim s11 As Integer
        Dim s1 As Integer
        Dim s2 As Integer
        Dim s3 As Integer
        Dim c1 As Integer
        Dim c2 As Integer

        ' All three checksum targets equal Asc("F"). CreateLicenseString uses these same targets
        ' only for TraceDrawer1_1; its LigandTracer1_1 codes aim the first sum at Asc("E").
        cs1ln = 70 : cs2ln = 70 : cs3ln = 70
        swMode = SoftwareMode.StandardMode
        ' Both fixed keys return OK with company value 0 and Date.MaxValue before any format or
        ' length check.
        If licenseString.Equals(_KEY_FACTORY) Then
            companyIdenti = CompanyIdentification.Gartelor
            timeLimited = False
            expiryDate = Date.MaxValue
            errorMsg = ""
            swMode = SoftwareMode.FactoryMode
            Return LicenseStatus.OK
        End If
        If licenseString.Equals(_KEY_DEMO) Then
            companyIdenti = CompanyIdentification.Gartelor
            timeLimited = False
            expiryDate = Date.MaxValue
            errorMsg = ""
            swMode = SoftwareMode.DemoMode
            Return LicenseStatus.OK
        End If
        ' From here, Invalid returns may leave companyIdenti, timeLimited or expiryDate unset, so
        ' callers must check the status before reading them.
        If Not licenseString.StartsWith("<LTV-") OrElse Not licenseString.EndsWith(">") Then
            errorMsg = "License invalid - inaccurate format"
            Return LicenseStatus.Invalid
        End If
        ' The prefix, eight body characters and the closing ">" need 14 characters; longer strings
        ' pass, and any characters after the body are ignored.
        If licenseString.Length < 14 Then
            errorMsg = "License invalid - inaccurate number of characters"
            Return LicenseStatus.Invalid
        End If

        ' licenseString now holds only the body: index 0 is the company letter, 1 to 3 are the
        ' month, day and year letters, 4 to 6 are the checksum letters (s11, s1, s2), and 7 is the
        ' check letter.
        licenseString = licenseString.Substring(5, 8)

        timeCodeMidLetter = Asc(licenseString.Substring(1, 1))
        timeCodeStartLetter = Asc(licenseString.Substring(2, 1))
        timeCodeEndLetter = Asc(licenseString.Substring(3, 1))

        s11 = Asc(licenseString.Substring(4, 1))
        s1 = Asc(licenseString.Substring(5, 1))
        s2 = Asc(licenseString.Substring(6, 1))

        ' Find date from license code
        licenseMonth = "TSMVPOYWCFZKEBHXGDRIAQLUJN".LastIndexOf(Chr(timeCodeMidLetter))
        ' Each date letter is looked up in its own alphabet; LastIndexOf gives 0 to 25 for a
        ' listed letter and -1 for any other character.
        licenseDay = "ZVTAMHXFNWDGQEKRICULPJOSYB".LastIndexOf(Chr(timeCodeStartLetter))
        licenseYear = "UVRGNIYLEOFZWTXHQKMADSPJBC".LastIndexOf(Chr(timeCodeEndLetter))
        ' The year letter is the most significant base-26 digit, so num ranges from 0 to 17575 for
        ' listed letters.
        num = licenseYear * 26 * 26 + licenseMonth * 26 + licenseDay
        ' An even num marks a time-limited code. An odd num is lowered by one so that it decodes
        ' to the same date as its even neighbour; for example, 1201 decodes like 1200 but carries
        ' no expiry.
        If Math.Abs(num * 0.5 - Math.Round(num * 0.5)) < 0.00000001 Then
            timeLimited = True
        Else
            timeLimited = False
            num -= 1                ' shift by one to avoid problems in decoding
            expiryDate = Date.MaxValue
        End If
        ' Translate to real year,month and date
        num = Math.Round(num / 2)
        licenseYear = 2000 + Math.Floor(num / 336)
        licenseMonth = Math.Floor((num - 336 * (licenseYear - 2000)) / 28)
        licenseDay = num - 336 * (licenseYear - 2000) - licenseMonth * 28
        ' Check company code
        licenseCompany = Asc(licenseString.Substring(0, 1)) - 67
        companyIdenti = CType(licenseCompany, CompanyIdentification)
        ' CType does not fail on an undefined value, so companyIdenti can hold an out-of-range
        ' value when this branch returns Invalid.
        If Not System.Enum.IsDefined(GetType(CompanyIdentification), licenseCompany) Then
            errorMsg = "License invalid - Cannot resolve company ID"
            Return LicenseStatus.Invalid
        End If
        ' real company
        cp1 = Asc(licenseString.Substring(0, 1)) + timeCodeMidLetter + timeCodeEndLetter + s1
        while cp1>90
            cp1 -= 26
        End While
        if Not cp1=Asc(licenseString.Substring(7, 1))
            errorMsg = "License invalid - Cannot resolve company ID"
            Return LicenseStatus.Invalid
        End If
        ' Check code
        c1 = Math.Floor(0.6 * (timeCodeMidLetter + timeCodeStartLetter - 76 - 76))
        c2 = Math.Floor(0.6 * (timeCodeStartLetter + timeCodeEndLetter - 76 - 76))
        s3 = Math.Floor(1.1 * licenseMonth - 0.1 * licenseDay + 0.3 * (timeCodeEndLetter - timeCodeStartLetter))
        cp1 = 75 + s2 - s1 + c1
        cp2 = 75 + s11 - s1 + c2
        cp3 = Math.Floor(70 + s11 - Math.Floor(0.25 * (152 + timeCodeMidLetter + timeCodeStartLetter)) + s3)
        ' Each sum must equal 70. cp3 fixes s11 for the given date, cp2 then fixes s1, and cp1
        ' then fixes s2, so for given date letters at most one checksum triple passes.
        If Not (cs1ln = cp1 And cs2ln = cp2 And cs3ln = cp3) Then
            errorMsg = "License invalid - checksum mismatch"
            Return LicenseStatus.Invalid
        End If
        ' Only time-limited codes get a real expiry; the others keep Date.MaxValue. Month 0 or day
        ' 0 falls before the base date because AddMonths and AddDays then receive -1. For example,
        ' year offset 1, month 9 and day 12 add 1 year, 8 months and 11 days to the base date.
        If timeLimited Then
            expiryDate = CType("#1/1/2000#", Date)
            expiryDate = expiryDate.AddYears(licenseYear - 2000)
            expiryDate = expiryDate.AddMonths(licenseMonth - 1)
            expiryDate = expiryDate.AddDays(licenseDay - 1)
            ' Response if code expired
            If Now() > expiryDate Then
                errorMsg = "License has expired"
                Return LicenseStatus.Expired
            End If
        End If

        errorMsg = "Valid code"
        Return LicenseStatus.OK
    End Function

    '=====================================================================
    ' Warning: code below is used only for generation of license codes, 
    ' it should not be a part of the executed program 
    '=====================================================================

    ''' <summary> 
    ''' Creates license codes for the passed company and software.
    ''' </summary>
    ''' <param name="company"> Company to generate codes for </param>
    ''' <param name="sw"> Software to create code for </param>
    ''' <remarks> Output is written to a text file chosen in a save dialogue </remarks>
    '''
    Public Shared Sub CreateLicenseString(ByVal company As CompanyIdentification, ByVal sw As SoftwareIdentification)
        Dim timeCodeMidLetter As Integer
        Dim timeCodeStartLetter As Integer
        Dim timeCodeEndLetter As Integer
        Dim swCodeAdditionLetter As Integer
        Dim licenseCompany As Integer
        Dim c1 As Integer
        Dim c2 As Integer
        Dim licenseCode As String
        Dim licenseDate As Date
        Dim errMsg As String = "", licenseMonth As Integer, licenseDay As Integer, licenseYear As Integer
        Dim checkResult As LicenseCheck.LicenseStatus
        Dim days As Integer
        Dim cs11 As Integer, cs12 As Integer, cs13 As Integer, cs21 As Integer, cs22 As Integer, cs23 As Integer
        Dim j4 As Integer, j5 As Integer, j6 As Integer
        Dim cs1ln As Integer, cs2ln As Integer, cs3ln As Integer
        Dim strl As String, exdate As Date
        Dim company1 As LicenseCheck.CompanyIdentification
        Dim timeLimited As Boolean
        Dim timeLimitedCheck As Boolean
        Dim expiryDate As Date
        Dim swMode As LicenseCheck.SoftwareMode
        Dim writer As StreamWriter = Nothing
        Dim sfd As SaveFileDialog = New SaveFileDialog()

        ' These are the targets the generator solves for. Only the TraceDrawer1_1 values match the
        ' checker's fixed 70s, so only those codes can show OK in the CHECK column.
        If sw = SoftwareIdentification.LigandTracer1_1 Then
            cs11 = Asc("E")
            cs12 = Asc("F")
            cs13 = Asc("F")
        ElseIf sw = SoftwareIdentification.TraceDrawer1_1 Then
            cs11 = Asc("F")
            cs12 = Asc("F")
            cs13 = Asc("F")
        End If

        strl = "<LTV-"
        licenseCompany = company
        Dim codes As New ArrayList

        sfd.Title = "Save License Codes As"
        sfd.Filter = "text file|*.txt"
        ' Cancelling the dialog returns before any file is created.
        If sfd.ShowDialog() <> DialogResult.OK Then
            Exit Sub
        End If

        Try
            writer = New StreamWriter(sfd.FileName)
            writer.WriteLine("File created " + Now().ToLongDateString)
            writer.WriteLine("Company: " + company.ToString + " =[ " + licenseCompany.ToString + " ]")
            ' i, j and k are the positions of the year, month and day letters. The date arithmetic
            ' below copies the checker's, so each of the 17576 triples gets the same date and
            ' time-limit flag that CheckLicenseString will decode.
            For i As Integer = 0 To 25
                For j As Integer = 0 To 25
                    For k As Integer = 0 To 25
                        days = i * 26 * 26 + j * 26 + k
                        If Math.Abs(days * 0.5 - Math.Round(days * 0.5)) < 0.00000001 Then
                            timeLimited = True
                        Else
                            timeLimited = False
                            days = days - 1
                        End If
                        days = Math.Round(days / 2)
                        licenseYear = 2000 + Math.Floor(days / 336)
                        licenseMonth = Math.Floor((days - 336 * (licenseYear - 2000)) / 28)
                        licenseDay = days - 336 * (licenseYear - 2000) - licenseMonth * 28
                        cs21 = Asc("TSMVPOYWCFZKEBHXGDRIAQLUJN".Substring(j, 1))
                        cs22 = Asc("ZVTAMHXFNWDGQEKRICULPJOSYB".Substring(k, 1))
                        cs23 = Asc("UVRGNIYLEOFZWTXHQKMADSPJBC".Substring(i, 1))
                        c1 = Math.Floor(0.6 * (cs21 + cs22 - 76 - 76))
                        c2 = Math.Floor(0.6 * (cs22 + cs23 - 76 - 76))
                        j4 = Math.Floor(1.1 * licenseMonth - 0.1 * licenseDay + 0.3 * (cs23 - cs22))
                        ' m, t and q are body letters 4, 5 and 6, each searched over 'A' to 'Z'. m
                        ' is solved first from the cs13 equation alone, t then from cs12 using m,
                        ' and q from cs11 using t. A date whose solution falls outside A to Z
                        ' produces no line.
                        For m As Integer = 65 To 90
                            If cs13 = (70 + m - Math.Floor(0.25 * (152 + cs21 + cs22)) + j4) Then
                                For t As Integer = 65 To 90
                                    If cs12 = (75 + m - t + c2) Then
                                        For q As Integer = 65 To 90
                                            If cs11 = (75 + q - t + c1) Then
                                                ' cs1ln is reused here as the company letter, and j5
                                                ' repeats the checker's reduction by 26 to get the
                                                ' check letter.
                                                cs1ln = licenseCompany + 67
                                                j5 = cs1ln + cs21 + cs23 + t
                                                Do While j5 > 90
                                                    j5 = j5 - 26
                                                Loop
                                                j6 = j5
                                                exdate = CType("#1/1/2000#", Date)
                                                exdate = exdate.AddYears(licenseYear - 2000)
                                                exdate = exdate.AddMonths(licenseMonth - 1)
                                                exdate = exdate.AddDays(licenseDay - 1)

                                                licenseCode = Chr(cs1ln) + Chr(cs21) + Chr(cs22) + Chr(cs23) _
                                                              + Chr(m) + Chr(t) + Chr(q) + Chr(j6)
                                                ' Each code is run back through the checker, and
                                                ' only its status and errMsg are kept. Time-limited
                                                ' codes whose date has passed report Expired.
                                                checkResult = LicenseCheck.CheckLicenseString(strl + licenseCode + ">", company1, timeLimitedCheck,
                                                                                      expiryDate, swMode, errMsg)
                                                licenseCode = "CODE " + strl + licenseCode + "> Valid "
                                                If timeLimited Then
                                                    licenseCode = licenseCode + "to " + exdate.ToLongDateString
                                                Else
                                                    licenseCode = licenseCode + "forever"
                                                End If
                                                licenseCode = licenseCode + " CHECK::" + checkResult.ToString + " " + errMsg
                                                writer.WriteLine(licenseCode)
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    Next
                Next
            Next
        Catch exc As Exception

        Finally
            ' Runs whether the loops finish or an exception is caught, so the writer is always
            ' flushed and closed.
            If writer IsNot Nothing Then writer.Close()

        End Try
    End Sub
End Class
