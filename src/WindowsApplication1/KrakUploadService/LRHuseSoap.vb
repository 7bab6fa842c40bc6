' Declares the SOAP service contract a WCF client proxy uses to create or update a house, delete a
' house and fetch case numbers. Each operation takes one request wrapper and returns its matching
' response type. The Action URI selects the server operation, and ReplyAction "*" accepts a reply
' with any action.
Option Strict On
Option Explicit On


Namespace KrakUploadService
    
    <System.ServiceModel.ServiceContractAttribute(ConfigurationName:="KrakUploadService.LRHuseSoap"),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")>  _
    Public Interface LRHuseSoap
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/CreateOrUpdateHouse", ReplyAction:="*")>  _
        Function CreateOrUpdateHouse(ByVal request As KrakUploadService.CreateOrUpdateHouseRequest) As KrakUploadService.CreateOrUpdateHouseResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/DeleteHouse", ReplyAction:="*")>  _
        Function DeleteHouse(ByVal request As KrakUploadService.DeleteHouseRequest) As KrakUploadService.DeleteHouseResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetSagsNrs", ReplyAction:="*")>  _
        Function GetSagsNrs(ByVal request As KrakUploadService.GetSagsNrsRequest) As KrakUploadService.GetSagsNrsResponse
    End Interface
    
End Namespace
