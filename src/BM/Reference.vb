Option Strict On
Option Explicit On


Namespace BM
    
    ''' <summary>
    ''' SOAP client of the Bing Maps geocode service, generated from its service description and
    ''' cut down to reverse geocoding. The caller sets Url.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="BasicHttpBinding_IGeocodeService", [Namespace]:="http://dev.virtualearth.net/webservices/v1/geocode/contracts")>  _
    Public Class GeocodeService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Created on the first ReverseGeocodeAsync call and reused for later ones; it sends every
        ''' completion to OnReverseGeocodeOperationCompleted.
        ''' </summary>
        Private ReverseGeocodeOperationCompleted As System.Threading.SendOrPostCallback
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Raised once for each ReverseGeocodeAsync call. InvokeAsync posts the completion through
        ''' the synchronization context that was current at the call, so a Windows Forms caller gets
        ''' it on its UI thread.
        ''' </summary>
        Public Event ReverseGeocodeCompleted As ReverseGeocodeCompletedEventHandler
        
        ''' <summary>
        ''' The SOAP action and namespaces must match the service contract, or the server cannot
        ''' route the request. Literal with Wrapped puts the request element inside a ReverseGeocode
        ''' element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://dev.virtualearth.net/webservices/v1/geocode/contracts/IGeocodeService/ReverseGeocode", RequestNamespace:="http://dev.virtualearth.net/webservices/v1/geocode/contracts", ResponseNamespace:="http://dev.virtualearth.net/webservices/v1/geocode/contracts", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ReverseGeocode(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal request As ReverseGeocodeRequest) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> GeocodeResponse
            ' Blocks until the reply arrives. A SOAP fault throws SoapException and a transport
            ' failure throws WebException, so no GeocodeResponse is returned in either case.
            Dim results() As Object = Me.Invoke("ReverseGeocode", New Object() {request})
            ' results(0) is the deserialized ReverseGeocodeResult element. A nil element gives
            ' Nothing, so a caller must allow for a Nothing response.
            Return CType(results(0),GeocodeResponse)
        End Function
        
        ''' <summary>
        ''' userState comes back unchanged as the event's UserState, which lets a caller with
        ''' several requests in flight match each reply to its request.
        ''' </summary>
        Public Sub ReverseGeocodeAsync(ByVal request As ReverseGeocodeRequest, ByVal userState As Object)
            If (Me.ReverseGeocodeOperationCompleted Is Nothing) Then
                Me.ReverseGeocodeOperationCompleted = AddressOf Me.OnReverseGeocodeOperationCompleted
            End If
            ' Returns at once; the result arrives only through ReverseGeocodeCompleted.
            Me.InvokeAsync("ReverseGeocode", New Object() {request}, Me.ReverseGeocodeOperationCompleted, userState)
        End Sub
        
        Private Sub OnReverseGeocodeOperationCompleted(ByVal arg As Object)
            ' ReverseGeocodeCompletedEvent is the hidden field behind the event. With no handler
            ' attached, the completed result is dropped without notice.
            If (Not (Me.ReverseGeocodeCompletedEvent) Is Nothing) Then
                ' InvokeAsync hands its callback an InvokeCompletedEventArgs, so this cast holds
                ' for any call started by ReverseGeocodeAsync.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results is not read here, so a failed call surfaces only when a handler reads
                ' Result.
                RaiseEvent ReverseGeocodeCompleted(Me, New ReverseGeocodeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34209"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://dev.virtualearth.net/webservices/v1/geocode")>  _
    Public Class ReverseGeocodeRequest
        
        ''' <summary>
        ''' The request type lives in the geocode namespace, but Credentials must be written in the
        ''' common namespace; this attribute makes the serializer do that.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://dev.virtualearth.net/webservices/v1/common")>  _
        Public Credentials As Credentials
        
        Public Location As Location
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34209"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://dev.virtualearth.net/webservices/v1/common")>  _
    Public Class Credentials
        
        Public ApplicationId As String
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34209"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://dev.virtualearth.net/webservices/v1/common")>  _
    Public Class Location
        
        Public Latitude As Double
        
        ''' <summary>
        ''' XmlSerializer writes Latitude only when this is True, so a request built without setting
        ''' it sends no latitude at all. On reading, the flag is set when the element was present.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public LatitudeSpecified As Boolean
        
        Public Longitude As Double
        
        ''' <summary>
        ''' Same rule as LatitudeSpecified: leaving it False drops Longitude from the request.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public LongitudeSpecified As Boolean
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34209"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://dev.virtualearth.net/webservices/v1/geocode")>  _
    Public Class GeocodeResponse
        
        ''' <summary>
        ''' A nil Results element deserializes to Nothing rather than an empty array, so check for
        ''' Nothing before iterating.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true)>  _
        Public Results() As GeocodeResult
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34209"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://dev.virtualearth.net/webservices/v1/geocode")>  _
    Public Class GeocodeResult
        
        ''' <summary>
        ''' Nothing when the result has no Address element; any of its strings can also be Nothing.
        ''' </summary>
        Public Address As Address
        
        ''' <summary>
        ''' This is a value type, so a result with no Confidence element keeps 0, which is High, the
        ''' surest value.
        ''' </summary>
        Public Confidence As Confidence
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34209"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://dev.virtualearth.net/webservices/v1/common")>  _
    Public Class Address
        
        Public AddressLine As String
        
        Public CountryRegion As String
        
        Public Locality As String
    End Class
    
    ''' <summary>
    ''' Ordered from best to worst, so a smaller value means a surer result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34209"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://dev.virtualearth.net/webservices/v1/common")>  _
    Public Enum Confidence
        ''' <summary>
        ''' XmlSerializer matches the element text to these names exactly; any other text makes
        ''' deserialization throw InvalidOperationException.
        ''' </summary>
        High
        Medium
        Low
    End Enum
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")>  _
    Public Delegate Sub ReverseGeocodeCompletedEventHandler(ByVal sender As Object, ByVal e As ReverseGeocodeCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ReverseGeocodeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Set only by the constructor, from the Results of the InvokeCompletedEventArgs.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only this assembly creates these arguments, here from
        ''' OnReverseGeocodeOperationCompleted.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As GeocodeResponse
            Get
                ' Throws if the call failed or was cancelled.
                Me.RaiseExceptionIfNecessary
                ' Reached only when the call succeeded. RaiseExceptionIfNecessary throws
                ' TargetInvocationException wrapping Error, or InvalidOperationException when the
                ' call was cancelled, before results can be touched.
                Return CType(Me.results(0),GeocodeResponse)
            End Get
        End Property
    End Class
    
End Namespace
