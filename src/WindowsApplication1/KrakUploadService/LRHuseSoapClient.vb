Namespace KrakUploadService

    ''' <summary>
    ''' Messages of LRHuseSoap. The fields are sent in declaration order, so keep them in call order.
    ''' </summary>
    <System.ServiceModel.MessageContractAttribute(WrapperName:="CreateOrUpdateHouse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=True)> _
    Public Class CreateOrUpdateHouseRequest
        ''' <summary>
        ''' The three credential fields open each request type here, so the login travels inside
        ''' every message body rather than in a header.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)> Public userID As String
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)> Public username As String
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=2)> Public password As String
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=3)> Public sagsNr As String
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=4)> Public picture As String
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=5)> Public urlTilVisning As String
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=6)> Public vejnavn As String
        ''' <summary>
        ''' An Integer field cannot hold a letter suffix, so a house letter has no place in this
        ''' message.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=7)> Public husnr As Integer
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=8)> Public postnr As Integer
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=9)> Public postdistrikt As String
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=10)> Public hustype As Integer
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=11)> Public kontantpris As Integer
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=12)> Public udbetaling As Integer
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=13)> Public bruttoYdelse As Integer
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=14)> Public nettoYdelse As Integer
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=15)> Public boligAreal As Integer
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=16)> Public grundAreal As Integer
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=17)> Public introTekst As String
        ''' <summary>
        ''' Both coordinates are Doubles in XML, and XML writes numbers independent of culture. They
        ''' therefore always go out with a decimal point, unlike a value formatted with CStr.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=18)> Public utmX As Double
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=19)> Public utmY As Double
    End Class

    ''' <summary>
    ''' The reply wrapper must match the element name and namespace the service sends. Otherwise the
    ''' result field stays Nothing and no exception is raised.
    ''' </summary>
    <System.ServiceModel.MessageContractAttribute(WrapperName:="CreateOrUpdateHouseResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=True)> _
    Public Class CreateOrUpdateHouseResponse
        ''' <summary>
        ''' CreateOrUpdateHouse returns this string unchanged. Only an exception from the channel
        ''' marks an upload as failed, so the text here decides nothing.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)> Public CreateOrUpdateHouseResult As String
    End Class

    ''' <summary>
    ''' A house to delete is identified by sagsNr alone, under the same credentials used to create
    ''' it.
    ''' </summary>
    <System.ServiceModel.MessageContractAttribute(WrapperName:="DeleteHouse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=True)> _
    Public Class DeleteHouseRequest
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)> Public userID As String
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)> Public username As String
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=2)> Public password As String
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=3)> Public sagsNr As String
    End Class

    <System.ServiceModel.MessageContractAttribute(WrapperName:="DeleteHouseResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=True)> _
    Public Class DeleteHouseResponse
        ''' <summary>
        ''' DeleteHouse returns this string unchanged to its caller.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)> Public DeleteHouseResult As String
    End Class

    ''' <summary>
    ''' Carries only the three credential fields and no case number.
    ''' </summary>
    <System.ServiceModel.MessageContractAttribute(WrapperName:="GetSagsNrs", WrapperNamespace:="http://tempuri.org/", IsWrapped:=True)> _
    Public Class GetSagsNrsRequest
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)> Public userID As String
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)> Public username As String
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=2)> Public password As String
    End Class

    <System.ServiceModel.MessageContractAttribute(WrapperName:="GetSagsNrsResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=True)> _
    Public Class GetSagsNrsResponse
        ''' <summary>
        ''' This is the only reply in this service that is a list of strings rather than a single
        ''' string.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)> Public GetSagsNrsResult As String()
    End Class

    ''' <summary>
    ''' Client of LRHuseSoap. The parameterless constructor takes the endpoint from the application
    ''' configuration.
    ''' </summary>
    Public Class LRHuseSoapClient
        Inherits System.ServiceModel.ClientBase(Of LRHuseSoap)

        ''' <summary>
        ''' Copies its twenty arguments into a request message, sends it over the channel and
        ''' unwraps the single result string. Faults, timeouts and communication errors propagate to
        ''' the caller after the synchronization context has been put back.
        ''' </summary>
        Public Function CreateOrUpdateHouse(ByVal userID As String, ByVal username As String, ByVal password As String, ByVal sagsNr As String, ByVal picture As String, ByVal urlTilVisning As String, ByVal vejnavn As String, ByVal husnr As Integer, ByVal postnr As Integer, ByVal postdistrikt As String, _
                                            ByVal hustype As Integer, ByVal kontantpris As Integer, ByVal udbetaling As Integer, ByVal bruttoYdelse As Integer, ByVal nettoYdelse As Integer, ByVal boligAreal As Integer, ByVal grundAreal As Integer, ByVal introTekst As String, ByVal utmX As Double, ByVal utmY As Double) As String
            ' The initializer assigns by name, so the order of these parameters does not affect
            ' the order on the wire. That order is fixed only by the Order attributes.
            Dim request As New CreateOrUpdateHouseRequest With {.userID = userID, .username = username, .password = password, .sagsNr = sagsNr, .picture = picture, .urlTilVisning = urlTilVisning, .vejnavn = vejnavn, .husnr = husnr, .postnr = postnr, .postdistrikt = postdistrikt, _
                .hustype = hustype, .kontantpris = kontantpris, .udbetaling = udbetaling, .bruttoYdelse = bruttoYdelse, .nettoYdelse = nettoYdelse, .boligAreal = boligAreal, .grundAreal = grundAreal, .introTekst = introTekst, .utmX = utmX, .utmY = utmY}
            ' Channel is read inside the lambda, so opening the channel also happens while no
            ' context is set, not just the send itself.
            Return WithoutWindowContext(Function() MyBase.Channel.CreateOrUpdateHouse(request).CreateOrUpdateHouseResult)
        End Function

        ''' <summary>
        ''' Follows the same pattern as CreateOrUpdateHouse, with a four-field request and the same
        ''' context handling.
        ''' </summary>
        Public Function DeleteHouse(ByVal userID As String, ByVal username As String, ByVal password As String, ByVal sagsNr As String) As String
            Dim request As New DeleteHouseRequest With {.userID = userID, .username = username, .password = password, .sagsNr = sagsNr}
            Return WithoutWindowContext(Function() MyBase.Channel.DeleteHouse(request).DeleteHouseResult)
        End Function

        ''' <summary>
        ''' Mono's channel can post its completion to the caller's synchronization context. Called from
        ''' the window's thread, which blocks waiting for that completion, the call then hangs until its
        ''' timeout, so it runs without that context.
        ''' </summary>
        Private Shared Function WithoutWindowContext(ByVal serviceCall As Func(Of String)) As String
            ' Saved so it can be restored. On a thread without a context this is Nothing, and
            ' restoring Nothing is harmless.
            Dim context As System.Threading.SynchronizationContext = System.Threading.SynchronizationContext.Current
            ' Clears the context only for the current thread. Other threads and the form's own
            ' message loop keep theirs.
            System.Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
            Try
                ' The call runs synchronously, and its result is returned directly to the wrapper
                ' method.
                Return serviceCall()
            Finally
                ' Runs even when the call throws. Without it, the form thread would keep no
                ' context for the rest of the run, and later UI work on that thread would lose it.
                System.Threading.SynchronizationContext.SetSynchronizationContext(context)
            End Try
        End Function
    End Class

End Namespace
