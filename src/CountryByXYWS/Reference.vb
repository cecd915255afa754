Option Strict On
Option Explicit On


Namespace CountryByXYWS
    
    ''' <summary>
    ''' SOAP client of the CountryByXY service, generated from its service description. The
    ''' caller sets Url.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="BasicHttpBinding_ICountryByXY", [Namespace]:="http://www.ixrozo.cz/")>  _
    Public Class CountryByXY
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' x and y are Single, so about seven significant digits reach the service: a longitude of
        ''' 14.123456789 arrives as about 14.123457.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.ixrozo.cz/ICountryByXY/SinglePoint", RequestNamespace:="http://www.ixrozo.cz/", ResponseNamespace:="http://www.ixrozo.cz/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SinglePoint(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal AuthToken As String, ByVal x As Single, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal xSpecified As Boolean, ByVal y As Single, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal ySpecified As Boolean) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> String
            ' x and y are sent only when their ...Specified flag is true.
            Dim results() As Object = Me.Invoke("SinglePoint", New Object() {AuthToken, x, xSpecified, y, ySpecified})
            ' Can be Nothing when the service answers nil. MakeRides skips Nothing, as well as
            ' CCountryByXY.NoCountry, before collecting country codes.
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.ixrozo.cz/ICountryByXY/SinglePointDetails", RequestNamespace:="http://www.ixrozo.cz/", ResponseNamespace:="http://www.ixrozo.cz/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SinglePointDetails(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal AuthToken As String, ByVal x As Single, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal xSpecified As Boolean, ByVal y As Single, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal ySpecified As Boolean) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ICountryByXYDetails
            ' The ...Specified flags are XmlIgnore parameters. They only decide whether x and y
            ' are written; they are never sent themselves.
            Dim results() As Object = Me.Invoke("SinglePointDetails", New Object() {AuthToken, x, xSpecified, y, ySpecified})
            ' Besides the country, the reply carries the rectangle in which that country holds. A
            ' caller can reuse the answer for later points inside it without another call, which
            ' is what the ByRef ConstArea overload of CCountryByXY.CountryByXY reports.
            Return CType(results(0),ICountryByXYDetails)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.ixrozo.cz/ICountryByXY/MultiPoint", RequestNamespace:="http://www.ixrozo.cz/", ResponseNamespace:="http://www.ixrozo.cz/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function MultiPoint(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal AuthToken As String, <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true)> ByVal ps() As PointF) As <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true)> String()
            ' One country code per point, in the order of ps.
            Dim results() As Object = Me.Invoke("MultiPoint", New Object() {AuthToken, ps})
            ' A whole ride's points go in one round trip. A nil reply gives Nothing rather than an
            ' empty array.
            Return CType(results(0),String())
        End Function
    End Class
    
    ''' <summary>
    ''' This is the service's own type, not System.Drawing.PointF. Files that import System.Drawing
    ''' must qualify it, and points must be copied field by field.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34209"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ixrozo.cz/")>  _
    Public Class PointF
        
        ''' <summary>
        ''' x is longitude and y latitude. The lower-case field names become the element names, so
        ''' renaming them breaks the request.
        ''' </summary>
        Public x As Single
        
        Public y As Single
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34209"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ixrozo.cz/")>  _
    Public Class ICountryByXYDetails
        
        ''' <summary>
        ''' Same code format as SinglePoint's answer; CCountryByXY.NoCountry marks a point in no
        ''' country.
        ''' </summary>
        Public Country As String
        
        Public ConstArea As ConstArea
    End Class
    
    ''' <summary>
    ''' Rectangle around the point in which the country stays the same: X is longitude, Y latitude.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34209"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ixrozo.cz/")>  _
    Public Class ConstArea
        
        Public X1 As Single
        
        Public Y1 As Single
        
        Public X2 As Single
        
        Public Y2 As Single
    End Class
    
End Namespace
