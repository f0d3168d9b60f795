' Shared helpers for configuration, list data and input checks. Settings, the environment name,
' the list-data XML and the connection string are each computed once and then cached in the
' current user's session. Later calls in that session skip the registry, config and file reads,
' and all of these need HttpContext.Current with a session. The remaining methods are
' single-string regex checks and HTML encoding wrappers.
Imports System.Web
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports Microsoft.Win32
Imports System.Configuration
Imports System.Web.Mvc

Public Class Util

    ''' <summary>
    ''' Returns the value from the diffConfig/&lt;environment&gt; section when it is non-empty, else
    ''' the appSettings value. For example, under DEV a DataXmlPath entry in diffConfig/DEV wins.
    ''' The result is cached under "Label" plus the key, so only new sessions see config changes.
    ''' </summary>
    Public Shared Function GetAppSetting(ByVal Key As String) As String
        Dim Environment As String
        Dim KeyAppSetting As String
        Dim KeyEnv As String

        If HttpContext.Current.Session("Label" & Key) IsNot Nothing Then
            Return CType(HttpContext.Current.Session("Label" & Key), String)
        End If

        '環境
        Environment = GetEnvironment()
        KeyAppSetting = ConfigurationManager.AppSettings(Key)

        '環境別
        Dim section As System.Collections.Hashtable = _
            TryCast(System.Configuration.ConfigurationManager.GetSection("diffConfig/" + Environment), Hashtable)
        KeyEnv = ""
        KeyEnv = CType(section.Item(Key), String)
        ' A key missing from the section gives Nothing, which VB compares as equal to an empty
        ' string, so the lookup falls back to appSettings.
        If KeyEnv <> "" Then
            HttpContext.Current.Session("Label" & Key) = KeyEnv

            Return KeyEnv
        Else
            HttpContext.Current.Session("Label" & Key) = KeyAppSetting

            Return KeyAppSetting
        End If
    End Function

    ''' <summary>
    ''' Gives the environment name, except that PROD becomes an empty label: DEV yields "DEV" and
    ''' PROD yields "".
    ''' </summary>
    Public Shared Function GetSiteLabel() As String
        '環境の取得
        Dim _siteLabel As String

        If HttpContext.Current.Session("SiteLabel") IsNot Nothing Then
            Return CType(HttpContext.Current.Session("SiteLabel"), String)
        End If

        _siteLabel = GetEnvironment()

        If _siteLabel = "PROD" Then
            _siteLabel = ""
        End If

        HttpContext.Current.Session("SiteLabel") = _siteLabel

        Return _siteLabel
    End Function

    ''' <summary>
    ''' Reads the Label value under a fixed HKEY_LOCAL_MACHINE key through getRegValue. That call
    ''' returns an empty string when the key or the value is absent, and an empty result becomes
    ''' PROD.
    ''' </summary>
    Public Shared Function GetEnvironment() As String
        Dim _environment As String

        If HttpContext.Current.Session("Environment") IsNot Nothing Then
            Return CType(HttpContext.Current.Session("Environment"), String)
        End If

        _environment = getRegValue("SOFTWARE\sample-corp.example\ENV", "Label")

        If _environment = "" Then
            _environment = "PROD"
        End If

        HttpContext.Current.Session("Environment") = _environment

        Return _environment
    End Function

    Public Shared Function getRegValue(ByVal RegKeyPath As String, ByVal Value As String) As String

        Dim RegKey As Microsoft.Win32.RegistryKey = _
            Microsoft.Win32.Registry.LocalMachine.OpenSubKey(RegKeyPath, False)

        If RegKey Is Nothing Then
            Return ""
        Else
            Dim RegValue As String = RegKey.GetValue(Value, "").ToString()
            RegKey.Close()
            Return RegValue
        End If
    End Function

    ''' <summary>リストボックスの作成</summary>
    ''' <param name="ctrl">リストボックスオブジェクト</param>
    ''' <param name="KeyNo">KeyNo</param>
    ''' <remarks></remarks>
    Public Shared Sub AddListItem(ByRef ctrl As List(Of SelectListItem), ByVal KeyNo As Integer)
     
        ' Selects elements whose Value1 matches KeyNo and sorts them by SortNo parsed as an
        ' integer, so 10 follows 9. A non-numeric SortNo throws during the For Each.
        Dim XElements = From XTag As XElement In GetDataXML.Descendants("WebFormData") _
                       Where XTag.Attribute("Value1").Value = KeyNo _
                       Order By Integer.Parse(XTag.Attribute("SortNo").Value)

        Dim Value2 As String
        Dim JpName As String

        For Each dataItem As XElement In XElements
            ' Converting an XAttribute to String gives Nothing for a missing attribute rather than
            ' throwing.
            Value2 = dataItem.Attribute("Value2")
            JpName = dataItem.Attribute("JPNAME")
            ctrl.Add(New SelectListItem() With {.Text = JpName, .Value = Value2})
        Next

    End Sub

    ''' <summary>リストボックスの表示名称の取得</summary>
    ''' <param name="keyNo">キーNo</param>
    ''' <param name="Code">値</param>
    ''' <returns>表示用名称</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDataName(ByVal keyNo As String, ByVal Code As String) As String
        Dim JpName As String = ""
         
        Dim XElements = From XTag As XElement In GetDataXML.Descendants("WebFormData") _
            Where XTag.Attribute("Value1").Value = keyNo _
            AndAlso XTag.Attribute("Value2").Value = Code

        Dim dataItem As XElement

        ' When several elements match, the last JPNAME wins. With no match, the initial empty
        ' string is returned.
        For Each dataItem In XElements
            JpName = dataItem.Attribute("JPNAME")
        Next

        Return JpName
    End Function

    ''' <summary>
    ''' Loads the file named by the DataXmlPath setting and keeps the whole tree in the session.
    ''' Every later lookup in that session reuses it, and edits to the file only reach new sessions.
    ''' </summary>
    Public Shared Function GetDataXML() As XElement
        Dim _DataXmlPath As String
        Dim _mapPath As String
        Dim _XElement As XElement

        If HttpContext.Current.Session("SessionDataXmlPath") IsNot Nothing Then
            Return CType(HttpContext.Current.Session("SessionDataXmlPath"), XElement)
        End If

        _DataXmlPath = GetAppSetting("DataXmlPath")
        _mapPath = HttpContext.Current.Server.MapPath(_DataXmlPath)
        _XElement = XElement.Load(_mapPath)

        HttpContext.Current.Session("SessionDataXmlPath") = _XElement

        Return _XElement
    End Function

    ''' <summary>
    ''' Reads server, port, database, user, seed key and encrypted password from the registry key
    ''' named by DBConnectionRegKey. The seed key decrypts the password through Crypt.
    ''' </summary>
    Public Shared Function GetConnectionString() As String
        Dim DBConnectionRegKey As String
        Dim Password As String
        Dim EncryptedPassword As String
        Dim EncryptedSeedKey As String
        Dim ConnectStr As String
        Dim DBName As String
        Dim DBServer As String
        Dim DBPort As String
        Dim DBUser As String

        If HttpContext.Current.Session("SessionDBConnectionString") IsNot Nothing Then
            Return CType(HttpContext.Current.Session("SessionDBConnectionString"), String)
        End If

        DBConnectionRegKey = GetAppSetting("DBConnectionRegKey")

        DBServer = getRegValue(DBConnectionRegKey, "DBServer")
        DBPort = getRegValue(DBConnectionRegKey, "DBPort")
        DBName = getRegValue(DBConnectionRegKey, "DBName")
        DBUser = getRegValue(DBConnectionRegKey, "DBUser")

        EncryptedSeedKey = getRegValue(DBConnectionRegKey, "DBEncryptedSeedKey")
        EncryptedPassword = getRegValue(DBConnectionRegKey, "DBEncryptedPassword")

        Password = Crypt.DecryptTripleDES(EncryptedSeedKey, EncryptedPassword)

        ' A non-empty port follows a comma, so server db01 with port 1433 gives Data
        ' Source=db01,1433. The string is cached for the session.
        HttpContext.Current.Session("SessionDBConnectionString") = _
            "Data Source=" & DBServer & IIf(DBPort = "", "", "," & DBPort) & _
        ";Initial Catalog=" & DBName & ";User ID=" & DBUser & ";Password=" & Password & ";"

        ConnectStr = "Data Source=" & DBServer & IIf(DBPort = "", "", "," & DBPort) & _
            ";Initial Catalog=" & DBName & ";User ID=" & DBUser & ";Password=" & Password & ";"

        Return ConnectStr

    End Function

    Public Shared Function IsNumeric(ByVal value As String) As Boolean

        Dim r As Regex

        ' Accepts ASCII digits only. The * makes an empty string return True, while full-width
        ' digits return False.
        r = New Regex("^[0-9]*$")

        Return r.IsMatch(value)

    End Function


    Public Shared Function IsMail(ByVal value As String) As Boolean

        Dim r As Regex
        r = New Regex("^[a-zA-Z_0-9]+([-+.][a-zA-Z_0-9]+)*@[a-zA-Z_0-9]+([-.][a-zA-Z_0-9]+)*\.[a-zA-Z_0-9]+([-.][a-zA-Z_0-9]+)*$")
        Return r.IsMatch(value)

    End Function

    Public Shared Function IsKatakana(ByVal value As String) As Boolean

        Dim r As Regex

        ' Matches full-width katakana from ァ to ヶ plus ー. An empty string, spaces and half-width
        ' kana all fail.
        r = New Regex("^[ァ-ヶー]+$")

        Return r.IsMatch(value)

    End Function

    Public Shared Function IncludeSpecialCharacter(ByVal value As String) As Boolean

        Dim r As Regex
        ' The pattern is unanchored, so any one listed symbol anywhere in the value returns True.
        r = New Regex("[①②③④⑤⑥⑦⑧⑨⑩⑪⑫⑬⑭⑮⑯⑰⑱⑲⑳ⅠⅡⅢⅣⅤ≡∑∫∮√⊥∠∟⊿∵∩∪№㏍℡㊤㊥㊦㊧㊨㈱㈲㈹㍾㍽㍼㍻㍉㎜㎝㎞㎎㎏㏄㍉㌔㌢㍍㌘㌧㌃㌶㍑㍗㌍㌦㌣㌫㍊㌻ⅠⅡⅢⅣⅤⅥⅦⅧⅨⅩ]+")
        Return r.IsMatch(value)

    End Function

    Public Shared Function IncludeHalfCharacter(ByVal value As String) As Boolean

        Dim r As Regex
        ' Space through tilde covers printable ASCII, and ｡ through ﾟ covers half-width katakana.
        ' Any ASCII letter, digit or space returns True.
        r = New Regex("[ -~｡-ﾟ]+")
        Return r.IsMatch(value)

    End Function

    Public Shared Function IncludeZenAlphabet(ByVal value As String) As Boolean

        Dim r As Regex
        ' Full-width Latin letters only; IncludeZenNumeric does the same for full-width digits.
        r = New Regex("[ａ-ｚＡ-Ｚ]+")
        Return r.IsMatch(value)

    End Function

    Public Shared Function IncludeZenNumeric(ByVal value As String) As Boolean

        Dim r As Regex
        r = New Regex("[０-９]+")
        Return r.IsMatch(value)

    End Function

    Public Shared Function GetHtmlEncode(ByVal value As String) As String
        Return HttpUtility.HtmlEncode(value)
    End Function

    Public Shared Function GetHtmlDecode(ByVal value As String) As String
        Return HttpUtility.HtmlDecode(value)
    End Function

End Class
