Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel

Namespace myEmma

    ''' <summary>
    ''' Client of the email service's SOAP interface (RPC/encoded, in the namespace of the KeyValue
    ''' type beside it). Each call posts its arguments to Url and returns the String reply the
    ''' service sends; a SOAP fault comes back as a SoapException. Url may be set to another endpoint.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="emmaRemoteServiceBinding", [Namespace]:="https://rsvc1.e2ma.net/emmaWebServices.wsdl")>  _
    Partial Public Class emmaRemoteService_Service
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        '''<remarks/>
        Public Sub New()
            MyBase.New
            Me.Url = "https://rsvc1.e2ma.net/emmaWebServices.php"
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("https://rsvc1.e2ma.net/emmaWebServices.wsdl#getMailings", RequestNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl", ResponseNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl")>  _
        Public Function getMailings(ByVal login() As KeyValue, ByVal startDate As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            Dim results() As Object = Me.Invoke("getMailings", New Object() {login, startDate})
            Return CType(results(0),String)
        End Function

        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("https://rsvc1.e2ma.net/emmaWebServices.wsdl#editMember", RequestNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl", ResponseNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl")>  _
        Public Function editMember(ByVal login() As KeyValue, ByVal memberId As String, ByVal memberInfo() As KeyValue, ByVal groups() As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            Dim results() As Object = Me.Invoke("editMember", New Object() {login, memberId, memberInfo, groups})
            Return CType(results(0),String)
        End Function

        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("https://rsvc1.e2ma.net/emmaWebServices.wsdl#deleteMember", RequestNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl", ResponseNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl")>  _
        Public Function deleteMember(ByVal login() As KeyValue, ByVal memberId As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            Dim results() As Object = Me.Invoke("deleteMember", New Object() {login, memberId})
            Return CType(results(0),String)
        End Function

        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("https://rsvc1.e2ma.net/emmaWebServices.wsdl#addGroup", RequestNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl", ResponseNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl")>  _
        Public Function addGroup(ByVal login() As KeyValue, ByVal groupId As String, ByVal groupName As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            Dim results() As Object = Me.Invoke("addGroup", New Object() {login, groupId, groupName})
            Return CType(results(0),String)
        End Function

        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("https://rsvc1.e2ma.net/emmaWebServices.wsdl#addMembersToGroup", RequestNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl", ResponseNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl")>  _
        Public Function addMembersToGroup(ByVal login() As KeyValue, ByVal members() As String, ByVal groupId As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            Dim results() As Object = Me.Invoke("addMembersToGroup", New Object() {login, members, groupId})
            Return CType(results(0),String)
        End Function

        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("https://rsvc1.e2ma.net/emmaWebServices.wsdl#deleteMembersFromGroup", RequestNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl", ResponseNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl")>  _
        Public Function deleteMembersFromGroup(ByVal login() As KeyValue, ByVal members() As String, ByVal groupId As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            Dim results() As Object = Me.Invoke("deleteMembersFromGroup", New Object() {login, members, groupId})
            Return CType(results(0),String)
        End Function

        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("https://rsvc1.e2ma.net/emmaWebServices.wsdl#addMemberToGroup", RequestNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl", ResponseNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl")>  _
        Public Function addMemberToGroup(ByVal login() As KeyValue, ByVal email As String, ByVal groupId As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            Dim results() As Object = Me.Invoke("addMemberToGroup", New Object() {login, email, groupId})
            Return CType(results(0),String)
        End Function

        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("https://rsvc1.e2ma.net/emmaWebServices.wsdl#addField", RequestNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl", ResponseNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl")>  _
        Public Function addField(ByVal login() As KeyValue, ByVal fieldName As String, ByVal fieldInfo() As KeyValue) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            Dim results() As Object = Me.Invoke("addField", New Object() {login, fieldName, fieldInfo})
            Return CType(results(0),String)
        End Function

        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("https://rsvc1.e2ma.net/emmaWebServices.wsdl#getBounces", RequestNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl", ResponseNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl")>  _
        Public Function getBounces(ByVal login() As KeyValue, ByVal campaign() As KeyValue) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            Dim results() As Object = Me.Invoke("getBounces", New Object() {login, campaign})
            Return CType(results(0),String)
        End Function

        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("https://rsvc1.e2ma.net/emmaWebServices.wsdl#getOptOuts", RequestNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl", ResponseNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl")>  _
        Public Function getOptOuts(ByVal login() As KeyValue, ByVal campaign() As KeyValue) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            Dim results() As Object = Me.Invoke("getOptOuts", New Object() {login, campaign})
            Return CType(results(0),String)
        End Function

        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("https://rsvc1.e2ma.net/emmaWebServices.wsdl#getClicks", RequestNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl", ResponseNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl")>  _
        Public Function getClicks(ByVal login() As KeyValue, ByVal campaign() As KeyValue) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            Dim results() As Object = Me.Invoke("getClicks", New Object() {login, campaign})
            Return CType(results(0),String)
        End Function

        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("https://rsvc1.e2ma.net/emmaWebServices.wsdl#getOpens", RequestNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl", ResponseNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl")>  _
        Public Function getOpens(ByVal login() As KeyValue, ByVal campaign() As KeyValue) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            Dim results() As Object = Me.Invoke("getOpens", New Object() {login, campaign})
            Return CType(results(0),String)
        End Function

        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("https://rsvc1.e2ma.net/emmaWebServices.wsdl#getOverview", RequestNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl", ResponseNamespace:="https://rsvc1.e2ma.net/emmaWebServices.wsdl")>  _
        Public Function getOverview(ByVal login() As KeyValue, ByVal mailingId As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            Dim results() As Object = Me.Invoke("getOverview", New Object() {login, mailingId})
            Return CType(results(0),String)
        End Function
    End Class
End Namespace
