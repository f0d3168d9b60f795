' Static helpers for the web pages: setting and environment lookup, registry reads, drop-down data
' from an XML file, the database connection string and input pattern checks. Most lookups cache
' their result in the current user's session, so they need a live HttpContext with session state,
' and changes to config, registry or XML show up only in a new session. GetEnvironment feeds
' GetAppSetting and GetSiteLabel. GetAppSetting gives GetDataXML its file path, which AddListItem
' and GetDataName query, and gives GetConnectionString the registry key under which it finds the
' password it decrypts with Crypt.DecryptTripleDES.
Imports Microsoft.Win32
Imports System.Configuration
Imports System.Web
Imports System.Text.RegularExpressions
Imports System.Web.Configuration
Imports System.Xml.Linq
Imports System.Net.Mail

Public Class Util


#Region "Config"

    ''' <summary>
    ''' Looks in the session cache, then in the section for the current environment, then in
    ''' web.config appSettings; with environment "DEV", a non-empty entry in diffConfig/DEV wins
    ''' over the appSettings value.
    ''' </summary>
    Public Shared Function GetAppSetting(ByVal Key As String) As String
        ' sessionにキーが存在するかどうか?
        If System.Web.HttpContext.Current.Session("Label" + Key) IsNot Nothing Then
            Return System.Web.HttpContext.Current.Session("Label" + Key)
        End If

        ' 環境識別値を取得
        Dim envLabel As String = GetEnvironment()
        ' webConfigファイルの’appSettings’セクションから設定値を取得
        Dim DefaultValue As String = System.Configuration.ConfigurationManager.AppSettings(Key)

        Dim Value As String = ""
        Dim asConfig As System.Collections.Hashtable
        ' 環境ごとのappSettingsの設定ファイル
        asConfig = TryCast(System.Configuration.ConfigurationManager.GetSection("diffConfig/" + envLabel), System.Collections.Hashtable)

        ' 環境ごとのappSettingsセクションから、キーが存在するか?
        Value = asConfig.Item(Key)
        ' VB treats Nothing as equal to "", so a missing key and an empty value both fall through
        ' to the default.
        If Value <> "" Then
            ' 存在する場合は、そのキーに対する設定値を返す
            System.Web.HttpContext.Current.Session("Label" + Key) = Value

            Return Value
        End If
        System.Web.HttpContext.Current.Session("Label" + Key) = DefaultValue
        ' 存在しない場合は、デフォルトの設定値を返す
        Return DefaultValue

    End Function

    Shared Function GetSiteLabel() As String

        If Not System.Web.HttpContext.Current.Session("SiteLabel") Is Nothing Then
            Return System.Web.HttpContext.Current.Session("SiteLabel")
        End If

        Dim result As String = GetEnvironment()

        ' Production gets an empty label; any other name, such as "DEV", is returned unchanged.
        If result = "PROD" Then
            result = ""
        End If
        System.Web.HttpContext.Current.Session("SiteLabel") = result
        Return result
    End Function

    Shared Function GetEnvironment() As String

        If Not System.Web.HttpContext.Current.Session("Environment") Is Nothing Then
            Return System.Web.HttpContext.Current.Session("Environment")
        End If

        ' A missing registry key or value comes back as "" from getRegValue.
        Dim envType As String = getRegValue("SOFTWARE\priralin.jp\ENV", "Label")

        ' レジストリからenv_typeが取得できない場合は"PROD"とみなす
        If envType = "" Then
            envType = "PROD"
        End If
        System.Web.HttpContext.Current.Session("Environment") = envType

        Return envType

    End Function

    Public Shared Function getRegValue(ByVal RegKeyPath As String, _
                                       ByVal Value As String) As String
        ' The key is opened read-only, and a missing key or value both give "", so callers never
        ' get Nothing; a non-string value is turned into text, so a DWORD 1433 becomes "1433".
        Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey(RegKeyPath, False)
        If key Is Nothing Then
            Return "" ' Key Not Found!
        End If
        Dim regValue As String = key.GetValue(Value, "").ToString()
        key.Close()
        Return regValue
    End Function
#End Region

#Region "DropDownList"

    '-------------------------------------------------------------------------------
    ' ListBoxのtextとvalueを設定する
    '-------------------------------------------------------------------------------
    Public Shared Sub AddListItem(ByRef ctrl As List(Of System.Web.Mvc.SelectListItem), ByVal KeyNo As Integer)

        ' プルダウン(名称)リストを取得
        ' ListItemに追加
        Dim dataItems = From dataItem In GetDataXML.Descendants("WebFormData") _
                Where dataItem.Attribute("Value1").Value = KeyNo _
                Order By Integer.Parse(dataItem.Attribute("SortNo").Value)


        ' Value1 is compared with the Integer KeyNo, so VB converts it to a number, and SortNo is
        ' parsed, so "10" sorts after "9"; items are added to ctrl without clearing it.
        For Each dataItem As XElement In dataItems
            Dim itemValue As String = CStr(dataItem.Attribute("Value2"))
            Dim itemName As String = CStr(dataItem.Attribute("JPNAME"))
            ctrl.Add(New System.Web.Mvc.SelectListItem With {.Text = itemName, .Value = itemValue})

        Next


    End Sub


    '-------------------------------------------------------------------------------
    ' キーとコードに対する名称を取得する
    '-------------------------------------------------------------------------------
    Public Shared Function GetDataName(ByVal keyNo As String, ByVal Code As String) As String

        ' プルダウン(名称)リストを取得
        Dim result As String = ""
        ' Here both attributes are compared as strings, so "01" does not match "1"; with several
        ' matches the last JPNAME wins, and with none the result is "".
        Dim dataItems = From dataItem In GetDataXML.Descendants("WebFormData") _
                Where dataItem.Attribute("Value1").Value = keyNo _
                AndAlso dataItem.Attribute("Value2").Value = Code


        For Each dataItem As XElement In dataItems
            result = CStr(dataItem.Attribute("JPNAME"))
        Next
        Return result
    End Function
#End Region

    Public Shared Function GetDataXML() As XElement

        ' sessionにセッション変数が存在するかどうか?
        If Not System.Web.HttpContext.Current.Session("SessionDataXmlPath") Is Nothing Then
            ' The session entry holds the loaded XElement, not a path, so each session keeps its
            ' own copy of the file.
            Return System.Web.HttpContext.Current.Session("SessionDataXmlPath")
        End If

        Dim dataXmlPath As String = GetAppSetting("DataXmlPath")
        ' Web web.pathから実ファイルパスを取得
        Dim dataXmlFile As String = System.Web.HttpContext.Current.Server.MapPath(dataXmlPath)
        Dim dataXml As XElement = XElement.Load(dataXmlFile)
        System.Web.HttpContext.Current.Session("SessionDataXmlPath") = dataXml

        Return dataXml

    End Function

    Public Shared Function GetConnectionString() As String
        ' ---------------------------------------------------------------
        ' レジストリからDB Server, DB Port,DB接続情報を取得
        ' conStringの情報を復号化, DB Server, DB Port,DB接続情報を以下の接続文字列にセットして返す


        '　セッションにDBの接続情報が既に存在した場合、当該処理をスキップ
        If Not System.Web.HttpContext.Current.Session("SessionDBConnectionString") Is Nothing Then
            Return System.Web.HttpContext.Current.Session("SessionDBConnectionString")
        End If


        ' The registry key path comes from the DBConnectionRegKey setting, and each missing value
        ' becomes "" in the string.
        Dim dbConnectionRegKey As String = GetAppSetting("DBConnectionRegKey")
        Dim Server As String
        Dim Port As String
        Dim Database As String
        Dim User As String
        Dim seed As String
        Dim ePass As String
        Dim Pass As String


        Server = getRegValue(dbConnectionRegKey, "DBServer")
        Port = getRegValue(dbConnectionRegKey, "DBPort")
        Database = getRegValue(dbConnectionRegKey, "DBName")
        User = getRegValue(dbConnectionRegKey, "DBUser")
        seed = getRegValue(dbConnectionRegKey, "DBEncryptedSeedKey")
        ePass = getRegValue(dbConnectionRegKey, "DBEncryptedPassword")

        ' The seed is the key string given to Triple DES, so it must match the one used when the
        ' password was encrypted.
        Pass = Crypt.DecryptTripleDES(seed, ePass)

        ' A non-empty port follows a comma, so server "db01" and port "1433" give "Data
        ' Source=db01,1433;", while an empty port leaves only the server name.
        System.Web.HttpContext.Current.Session("SessionDBConnectionString") = "Data Source=" + Server + CStr(IIf(Port = "", "", "," & Port)) + ";Initial Catalog=" + Database _
        + ";User ID=" + User + ";Password=" + Pass + ";"

        Return "Data Source=" + Server + CStr(IIf(Port = "", "", "," & Port)) + ";Initial Catalog=" + Database _
        + ";User ID=" + User + ";Password=" + Pass + ";"
        ' ---------------------------------------------------------------

    End Function

#Region "パターンチェック"

    ''' <summary>
    ''' 数字（半角）チェック
    ''' </summary>
    Shared Function IsNumeric(ByVal value As String) As Boolean
        ' The * lets an empty string pass, and only ASCII digits match, so full-width digits fail.
        Dim reg As New Regex("^[0-9]*$")
        Return reg.IsMatch(value)
    End Function


    ''' <summary>
    ''' 英数字チェック
    ''' </summary>
    Shared Function IsAlphaNumeric(ByVal value As String) As Boolean
        ' An empty string passes here too.
        Dim reg As New Regex("^[0-9a-zA-Z]*$")
        Return reg.IsMatch(value)
    End Function
    ''' <summary>
    ''' メールアドレスチェック
    ''' </summary>
    Shared Function IsMail(ByVal value As String) As Boolean
        Dim reg As New Regex("^[a-zA-Z_0-9]+([-+.][a-zA-Z_0-9]+)*@[a-zA-Z_0-9]+([-.][a-zA-Z_0-9]+)*\.[a-zA-Z_0-9]+([-.][a-zA-Z_0-9]+)*$")
        Return reg.IsMatch(value)
    End Function

    ''' <summary>
    ''' カタカナチェック
    ''' </summary>
    Shared Function IsKatakana(ByVal value As String) As Boolean
        ' The + rejects empty text, and only full-width katakana and the long-vowel mark match, so
        ' half-width katakana or a space fails.
        Dim reg As New Regex("^[ァ-ヶー]+$")
        Return reg.IsMatch(value)
    End Function

    ''' <summary>
    ''' ㈱や①などの環境依存文字列をチェック
    ''' </summary>
    Shared Function IncludeSpecialCharacter(ByVal value As String) As Boolean
        ' The pattern has no anchors, so one listed character anywhere gives True.
        Dim reg As New Regex("[①②③④⑤⑥⑦⑧⑨⑩⑪⑫⑬⑭⑮⑯⑰⑱⑲⑳ⅠⅡⅢⅣⅤ≡∑∫∮√⊥∠∟⊿∵∩∪№㏍℡㊤㊥㊦㊧㊨㈱㈲㈹㍾㍽㍼㍻㍉㎜㎝㎞㎎㎏㏄㍉㌔㌢㍍㌘㌧㌃㌶㍑㍗㌍㌦㌣㌫㍊㌻ⅠⅡⅢⅣⅤⅥⅦⅧⅨⅩ]+")
        Return reg.IsMatch(value)
    End Function

    ''' <summary>
    ''' 半角文字が含まれているかチェック
    ''' </summary>
    Shared Function IncludeHalfCharacter(ByVal value As String) As Boolean
        ' The ranges cover printable ASCII from space to tilde and the half-width katakana block;
        ' one such character anywhere gives True.
        Dim reg As New Regex("[ -~｡-ﾟ]+")
        Return reg.IsMatch(value)
    End Function

    ''' <summary>
    ''' 全角の英語が含まれているかチェック
    ''' </summary>
    Shared Function IncludeZenAlphabet(ByVal value As String) As Boolean
        Dim reg As New Regex("[ａ-ｚＡ-Ｚ]+")
        Return reg.IsMatch(value)
    End Function

    ''' <summary>
    ''' 全角の数字が含まれているかチェック
    ''' </summary>
    Shared Function IncludeZenNumeric(ByVal value As String) As Boolean
        Dim reg As New Regex("[０-９]+")
        Return reg.IsMatch(value)
    End Function

    ''' <summary>
    ''' HTMLエンコード
    ''' </summary>
    Shared Function GetHtmlEncode(ByVal value As String) As String
        Return HttpUtility.HtmlEncode(value)
    End Function

    ''' <summary>
    ''' HTMLデコード
    ''' </summary>
    Shared Function GetHtmlDecode(ByVal value As String) As String
        Return HttpUtility.HtmlDecode(value)
    End Function

    ''' <summary>
    ''' パスワードのチェック
    ''' </summary>
    Shared Function ValidatePassword(pwd As String) As Boolean

        ' All four patterns must match: 6 to 20 ASCII letters or digits, with at least one digit,
        ' one lowercase and one uppercase letter; "Abc123" passes, "abc123" and "Abc12" fail.
        Dim regLen as new Regex("^[a-zA-Z0-9]{6,20}$")
        Dim regNum as new Regex("[0-9]")
        Dim regLower as new Regex("[a-z]")
        Dim regUpper as new Regex("[A-Z]")

        If regLen.IsMatch(pwd) AndAlso (regNum.IsMatch(pwd) And regLower.IsMatch(pwd) And regUpper.IsMatch(pwd)) Then
            Return True
        End If

        Return False
    End Function

#End Region

End Class
