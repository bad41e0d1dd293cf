Imports System.ServiceModel

Namespace eAuthorization

    ''' <summary>The e-authorization web service (an .asmx, SOAP 1.1 document/literal).</summary>
    <ServiceContract(Namespace:="http://tempuri.org/", ConfigurationName:="eAuthorization.ValidateTransactionsSoap")>
    Public Interface ValidateTransactionsSoap

        ''' <summary>
        ''' The two ByRef parameters come back from the reply as out values next to the integer
        ''' result, so callers read errorMessage and errorReport only after the call returns.
        ''' </summary>
        <OperationContract(Action:="http://tempuri.org/UploadTransaction", ReplyAction:="*")>
        <XmlSerializerFormat()>
        Function UploadTransaction(ByVal login As String, ByVal pwd As String, ByVal fileContent() As Byte, ByVal fileName As String,
                                   ByRef errorMessage As String, ByRef errorReport() As Byte) As Integer
    End Interface

    ''' <summary>The client of the service, its binding from the named endpoint of the config file.</summary>
    Public Class ValidateTransactionsSoapClient
        Inherits ClientBase(Of ValidateTransactionsSoap)
        Implements ValidateTransactionsSoap

        ''' <summary>
        ''' The endpoint element named here supplies the binding and its settings, while
        ''' remoteAddress replaces its address, so the service location can differ per call without
        ''' editing the config file.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            ' A remoteAddress that is not an absolute URI makes the EndpointAddress constructor
            ' throw, before any channel exists.
            MyBase.New(endpointConfigurationName, New EndpointAddress(remoteAddress))
        End Sub

        Public Function UploadTransaction(ByVal login As String, ByVal pwd As String, ByVal fileContent() As Byte, ByVal fileName As String,
                                          ByRef errorMessage As String, ByRef errorReport() As Byte) As Integer Implements ValidateTransactionsSoap.UploadTransaction
            ' Channel is created on first use; the ByRef arguments pass straight through, so the
            ' caller's variables receive the service's error text and report.
            Return Channel.UploadTransaction(login, pwd, fileContent, fileName, errorMessage, errorReport)
        End Function
    End Class
End Namespace
