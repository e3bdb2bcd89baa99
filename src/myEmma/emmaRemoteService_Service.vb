Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel

Namespace myEmma

    ''' <summary>
    ''' Client of the email service's SOAP interface (RPC/encoded, in the namespace of the KeyValue
    ''' type beside it). Each call posts its arguments to Url and returns the String reply the
    ''' service sends; a SOAP fault comes back as a SoapException. Url may be set to another endpoint.
    ''' </summary>
    <DebuggerStepThrough(), DesignerCategory("code"), WebServiceBinding(Name:="emmaRemoteServiceBinding", [Namespace]:=emmaRemoteService_Service.ksWsdl)>
    Partial Public Class emmaRemoteService_Service
        Inherits SoapHttpClientProtocol
        ''' <summary>
        ''' Used three ways: as the binding namespace, as the prefix of every SOAPAction (then "#"
        ''' and the method name), and as the request and response namespace. Changing it changes
        ''' every message sent. It must be a constant because attribute arguments have to be
        ''' constants.
        ''' </summary>
        Friend Const ksWsdl As String = "https://rsvc1.e2ma.net/emmaWebServices.wsdl"

        ''' <summary>
        ''' The endpoint the requests are posted to differs from ksWsdl, which only names the
        ''' namespace. Callers may overwrite Url after construction.
        ''' </summary>
        Public Sub New()
            Me.Url = "https://rsvc1.e2ma.net/emmaWebServices.php"
        End Sub

        ''' <summary>
        ''' RPC style: the arguments go out as parameters of an element named after the method, and
        ''' the reply's value is read from its "return" element.
        ''' </summary>
        <SoapRpcMethod(ksWsdl & "#getMailings", RequestNamespace:=ksWsdl, ResponseNamespace:=ksWsdl)>
        Public Function getMailings(ByVal login() As KeyValue, ByVal startDate As String) As <System.Xml.Serialization.SoapElement("return")> String
            ' Invoke looks the method up by the name in the string, so that string must match this
            ' method's name. It returns the reply values as an array, with the return value at 0,
            ' and the argument array must keep the parameter order.
            Return CType(Me.Invoke("getMailings", New Object() {login, startDate})(0), String)
        End Function

        <SoapRpcMethod(ksWsdl & "#editMember", RequestNamespace:=ksWsdl, ResponseNamespace:=ksWsdl)>
        Public Function editMember(ByVal login() As KeyValue, ByVal memberId As String, ByVal memberInfo() As KeyValue, ByVal groups() As String) As <System.Xml.Serialization.SoapElement("return")> String
            ' memberInfo and groups are serialized as encoded arrays after the login and the
            ' member id.
            Return CType(Me.Invoke("editMember", New Object() {login, memberId, memberInfo, groups})(0), String)
        End Function

        <SoapRpcMethod(ksWsdl & "#deleteMember", RequestNamespace:=ksWsdl, ResponseNamespace:=ksWsdl)>
        Public Function deleteMember(ByVal login() As KeyValue, ByVal memberId As String) As <System.Xml.Serialization.SoapElement("return")> String
            ' Sends only the login and the member id.
            Return CType(Me.Invoke("deleteMember", New Object() {login, memberId})(0), String)
        End Function

        <SoapRpcMethod(ksWsdl & "#addGroup", RequestNamespace:=ksWsdl, ResponseNamespace:=ksWsdl)>
        Public Function addGroup(ByVal login() As KeyValue, ByVal groupId As String, ByVal groupName As String) As <System.Xml.Serialization.SoapElement("return")> String
            ' groupId and groupName go out in that order, as the service's parameter order
            ' requires.
            Return CType(Me.Invoke("addGroup", New Object() {login, groupId, groupName})(0), String)
        End Function

        <SoapRpcMethod(ksWsdl & "#addMembersToGroup", RequestNamespace:=ksWsdl, ResponseNamespace:=ksWsdl)>
        Public Function addMembersToGroup(ByVal login() As KeyValue, ByVal members() As String, ByVal groupId As String) As <System.Xml.Serialization.SoapElement("return")> String
            ' Here members comes before groupId, the reverse of the order in addGroup's arguments.
            Return CType(Me.Invoke("addMembersToGroup", New Object() {login, members, groupId})(0), String)
        End Function

        <SoapRpcMethod(ksWsdl & "#deleteMembersFromGroup", RequestNamespace:=ksWsdl, ResponseNamespace:=ksWsdl)>
        Public Function deleteMembersFromGroup(ByVal login() As KeyValue, ByVal members() As String, ByVal groupId As String) As <System.Xml.Serialization.SoapElement("return")> String
            ' Same argument layout as addMembersToGroup; only the action name differs.
            Return CType(Me.Invoke("deleteMembersFromGroup", New Object() {login, members, groupId})(0), String)
        End Function

        <SoapRpcMethod(ksWsdl & "#addMemberToGroup", RequestNamespace:=ksWsdl, ResponseNamespace:=ksWsdl)>
        Public Function addMemberToGroup(ByVal login() As KeyValue, ByVal email As String, ByVal groupId As String) As <System.Xml.Serialization.SoapElement("return")> String
            ' Takes a single email as a string, not an array of members.
            Return CType(Me.Invoke("addMemberToGroup", New Object() {login, email, groupId})(0), String)
        End Function

        <SoapRpcMethod(ksWsdl & "#addField", RequestNamespace:=ksWsdl, ResponseNamespace:=ksWsdl)>
        Public Function addField(ByVal login() As KeyValue, ByVal fieldName As String, ByVal fieldInfo() As KeyValue) As <System.Xml.Serialization.SoapElement("return")> String
            ' The field's settings go out as a KeyValue array after its name.
            Return CType(Me.Invoke("addField", New Object() {login, fieldName, fieldInfo})(0), String)
        End Function

        <SoapRpcMethod(ksWsdl & "#getBounces", RequestNamespace:=ksWsdl, ResponseNamespace:=ksWsdl)>
        Public Function getBounces(ByVal login() As KeyValue, ByVal campaign() As KeyValue) As <System.Xml.Serialization.SoapElement("return")> String
            ' campaign is a KeyValue array, the same shape as in getOptOuts, getClicks and
            ' getOpens.
            Return CType(Me.Invoke("getBounces", New Object() {login, campaign})(0), String)
        End Function

        <SoapRpcMethod(ksWsdl & "#getOptOuts", RequestNamespace:=ksWsdl, ResponseNamespace:=ksWsdl)>
        Public Function getOptOuts(ByVal login() As KeyValue, ByVal campaign() As KeyValue) As <System.Xml.Serialization.SoapElement("return")> String
            ' Same layout as getBounces.
            Return CType(Me.Invoke("getOptOuts", New Object() {login, campaign})(0), String)
        End Function

        <SoapRpcMethod(ksWsdl & "#getClicks", RequestNamespace:=ksWsdl, ResponseNamespace:=ksWsdl)>
        Public Function getClicks(ByVal login() As KeyValue, ByVal campaign() As KeyValue) As <System.Xml.Serialization.SoapElement("return")> String
            ' Same layout as getBounces.
            Return CType(Me.Invoke("getClicks", New Object() {login, campaign})(0), String)
        End Function

        <SoapRpcMethod(ksWsdl & "#getOpens", RequestNamespace:=ksWsdl, ResponseNamespace:=ksWsdl)>
        Public Function getOpens(ByVal login() As KeyValue, ByVal campaign() As KeyValue) As <System.Xml.Serialization.SoapElement("return")> String
            ' Same layout as getBounces.
            Return CType(Me.Invoke("getOpens", New Object() {login, campaign})(0), String)
        End Function

        <SoapRpcMethod(ksWsdl & "#getOverview", RequestNamespace:=ksWsdl, ResponseNamespace:=ksWsdl)>
        Public Function getOverview(ByVal login() As KeyValue, ByVal mailingId As String) As <System.Xml.Serialization.SoapElement("return")> String
            ' Unlike the other reports, takes a plain mailing id string rather than a KeyValue
            ' array.
            Return CType(Me.Invoke("getOverview", New Object() {login, mailingId})(0), String)
        End Function
    End Class
End Namespace
