' Looks up the postal code given as id in the XML file named by the DataPostalXML setting. It
' passes the three address parts to the view through ViewData.
Imports System.Xml.Linq
Imports System.Web
Imports System.Web.Mvc

Namespace WebForm
Public Class PostalController
    Inherits System.Web.Mvc.Controller

    Function Postal(ByVal id As String) As ActionResult
        Dim strAddress1 As String = ""
        Dim strAddress2 As String = ""
        Dim strAddress3 As String = ""

        Dim _DataPostalXML As String
        Dim _mapPath As String
        Dim _XElement As XElement
        _DataPostalXML = Util.GetAppSetting("DataPostalXML")
        _mapPath = System.Web.HttpContext.Current.Server.MapPath(_DataPostalXML)
        _XElement = XElement.Load(_mapPath)

        Dim XElements = _XElement.Descendants("address").Where(Function(x) x.Element("postalcode").Value = id)

        ' The file is reloaded on every request. Value takes the first matching address, and an
        ' unknown code leaves all three parts Nothing.
        strAddress1 = XElements.<address1>.Value
        strAddress2 = XElements.<address2>.Value
        strAddress3 = XElements.<address3>.Value

        ViewData("postal_address1_value") = strAddress1
        ViewData("postal_address2_value") = strAddress2
        ViewData("postal_address3_value") = strAddress3

        Return View()
    End Function
End Class
End Namespace
