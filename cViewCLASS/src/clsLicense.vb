Imports System.Xml
Imports Elletra.StaticElletra

Public Class clsLicense : Inherits clsCViewDoc

	''' <summary>
	''' Starting text only; LoadFile calls Reset, which empties it before any file is read.
	''' </summary>
	Public LicenseName As String = "Demo Version for evaluation purposes"
	Public DisplayName As String = ""
	Public LicenseCode As String = ""
	''' <summary>
	''' Starts three years back so the first LicenseDate read from a file is later and replaces it.
	''' </summary>
	Public LicenseDate As Date = Today.AddYears(-3)
	Public ExpiredDate As Date
    Public LicenseFormat As String
    Public Registration As String = ""
	Public Instructions As String
	Public LicenseApp As String
	Public Trial As Boolean
	Public LicenseFile As String
    Public Product As String
	Public MachineName As String
	Public LicenseStatus As String
    Private Licensekey As String
	''' <summary>
	''' Semicolon-separated paths of every license file found, or "(Not found)" when there are none.
	''' </summary>
	Public LicenseFileList As String
    ''' <summary>
    ''' Key for Encrypt and Decrypt; Reset sets a default, and an Encryption element read from a
    ''' file replaces it for the elements that follow.
    ''' </summary>
    Public Encryption As String

    Public Overrides Sub LoadFile(ByVal sFile As String, ByVal sBase As String)

        Dim sList() As String
        Dim xmlDocLicense As XmlDocument = New XmlDocument
        Dim sLic As String

        ' Reset runs before the scan so values from an earlier load don't carry over.
        Reset()
        LicenseFileList = ""
        ' Only the folder of sFile is used; every file there named license with any extension is
        ' read.
        sList = IO.Directory.GetFiles(IO.Path.GetDirectoryName(sFile), "license.*")

        If sList.Length > 0 Then
            ' Files are parsed into the same fields in turn, so a later file overrides earlier
            ' values except LicenseDate, which keeps the latest date; LicenseFile ends as the last
            ' path, and Encryption is not reset between files.
            For Each sLic In sList
                If LicenseFileList = "" Then
                    LicenseFileList = sLic
                Else
                    LicenseFileList &= ";" & sLic
                End If
                xmlDocLicense.Load(sLic)
                ParseLicense(xmlDocLicense)
                LicenseFile = sLic
            Next
        Else
            LicenseFile = ""
        End If
        If LicenseFileList = "" Then LicenseFileList = "(Not found)"

    End Sub

	Public Sub Reset()

        LicenseName = ""
        DisplayName = ""
        LicenseCode = ""
        LicenseDate = Today.AddYears(-3)
        ExpiredDate = Now.AddDays(-30)
        LicenseFormat = "XML"
        Instructions = ""
        LicenseApp = ""
        LicenseFile = ""
        Product = ""
        Encryption = "Original"

	End Sub

	Private Sub ParseLicense(ByVal xFile As XmlDocument)

		Dim xNode1, xNode2 As XmlNode
        Dim dDate As Date
        Dim sDate As String

        xNode1 = xFile.SelectSingleNode("LicenseDoc")
        If xNode1 Is Nothing Then Return

        ' Children are handled in document order, so an Encryption element affects only the
        ' encrypted elements after it, which is why SaveXML writes it first.
        For Each xNode2 In xNode1.ChildNodes
            Select Case xNode2.Name
                Case "LicenseName" : LicenseName = Decrypt(xNode2.InnerText, Encryption)
                Case "DisplayName" : DisplayName = xNode2.InnerText
                Case "LicenseCode" : LicenseCode = Decrypt(xNode2.InnerText, Encryption)
                Case "LicenseDate"
                    sDate = Decrypt(xNode2.InnerText, Encryption)
                    ' A decrypted value that isn't a date is ignored and the current LicenseDate
                    ' stays.
                    If IsDate(sDate) Then
                        dDate = CDate(sDate)
                        If dDate > LicenseDate Then LicenseDate = dDate
                    End If
                Case "LicenseFormat" : LicenseFormat = xNode2.InnerText
                Case "Product" : Product = Decrypt(xNode2.InnerText, Encryption)
                Case "Instructions" : Instructions = xNode2.InnerText
                Case "Encryption" : Encryption = xNode2.InnerText
            End Select
        Next

	End Sub

	''' <summary>
	''' Clear resets the shared document to an empty LicenseDoc; empty text fields are omitted,
	''' while Encryption, LicenseDate and Instructions are always written.
	''' </summary>
	Public Sub SaveXML(ByVal sFile As String)

		Dim xNode As XmlNode

        Clear(sFile, "LicenseDoc")
		xNode = xmlDoc.SelectSingleNode("LicenseDoc")
		' Written first so a reader decrypts every later element with this key, as ParseLicense
		' expects.
		AddXMLElement(xmlDoc, xNode, "Encryption", Encryption)

		If LicenseName <> "" Then AddXMLElement(xmlDoc, xNode, "LicenseName", Encrypt(LicenseName, Encryption))
        If DisplayName <> "" Then AddXMLElement(xmlDoc, xNode, "DisplayName", DisplayName)
		If LicenseCode <> "" Then AddXMLElement(xmlDoc, xNode, "LicenseCode", Encrypt(LicenseCode, Encryption))
        If MachineName <> "" Then AddXMLElement(xmlDoc, xNode, "MachineName", Encrypt(MachineName, Encryption))
        If Registration <> "" Then AddXMLElement(xmlDoc, xNode, "Registration", Encrypt(Registration, Encryption))
        AddXMLElement(xmlDoc, xNode, "LicenseDate", Encrypt(DateFormat(LicenseDate), Encryption))
        If Product <> "" Then AddXMLElement(xmlDoc, xNode, "Product", Encrypt(Product, Encryption))
        AddXMLElement(xmlDoc, xNode, "Instructions", "Place this file in the Program folder to unlock the trial version")
		SaveFile(sFile)
	End Sub

	''' <summary>
	''' Branches are tried in order: a LicenseName that parses as a date makes a temporary license
	''' ending on that date; otherwise LicenseCode is checked against sKey with SearchString; with
	''' no code, CalcExpiredDate decides the trial state. The status is stored and returned.
	''' </summary>
	Public Function GetStatus(ByVal sApp As String, ByVal sKey As String) As String

		LicenseApp = sApp
        Licensekey = sKey
        ' For example, a LicenseName ten days ahead gives Temporary with Trial False, while one
        ' dated yesterday gives Expired with Trial True.
        If IsDate(LicenseName) Then
            ExpiredDate = CDate(LicenseName)
            If Today > ExpiredDate Then
                LicenseStatus = "Expired"
                DisplayName = "Expired System"
                Trial = True
                LicenseDate = Today
            Else
                LicenseStatus = "Temporary"
                DisplayName = "Temporary license extended to " & DateFormat(ExpiredDate) & ". Please contact your reseller or www.vendor.example to purchase the full version"
                Trial = False
                LicenseDate = Today
            End If
        ElseIf Not SearchString(LicenseCode, sKey) And LicenseCode <> "" Then
            LicenseStatus = "Invalid"
            DisplayName = "Invalid License file"
            Trial = True
            LicenseDate = Today
        ElseIf SearchString(LicenseCode, sKey) Then
			LicenseStatus = "Valid"
			Trial = False
		Else
			Trial = True
			' The trial end comes from the per-application registry value, not from the license
			' file.
			CalcExpiredDate()
            If ExpiredDate < Today Then
                LicenseStatus = "Expired"
                DisplayName = "Expired System"
                LicenseDate = Today
            Else
                LicenseStatus = "Trial"
                DisplayName = "Trial license will expire on " & DateFormat(ExpiredDate) & ". Please contact your reseller or www.vendor.example to purchase the full version or extend your trial period"
                LicenseDate = Today
            End If
        End If
        Return LicenseStatus

	End Function

	''' <summary>
	''' Sets ExpiredDate from a date kept in the user registry under a key named after LicenseApp,
	''' creating that value on first run.
	''' </summary>
	Private Sub CalcExpiredDate()

		Dim RegDate As String
		Dim ExDate As Date

        RegDate = GetUserReg("SOFTWARE\Elletra Technologies\" & LicenseApp, "RegDate")
        ' First run: the trial ends 30 days from today, and that date is stored.
        If RegDate = "" Then
            ExDate = Today
            RegDate = DateFormat(ExDate.AddDays(30))
            ' Once this runs, runtime errors for the rest of the procedure, such as a failed
            ' registry write, are skipped rather than raised.
            On Error Resume Next
            SetUserReg("SOFTWARE\Elletra Technologies\" & LicenseApp, "RegDate", RegDate)
        End If
        ExDate = CDate(RegDate)
        ' A stored date more than 33 days ahead is pulled in to three days from today and written
        ' back; a stored date 60 days ahead becomes today plus 3, while one 30 days ahead is kept.
        If ExDate > Today.AddDays(33) Then
            ExDate = Today.AddDays(3)
            SetUserReg("SOFTWARE\Elletra Technologies\" & LicenseApp, "RegDate", DateFormat(ExDate))
        End If
        ExpiredDate = ExDate

	End Sub

End Class
