' Defines a disposable channel that sends and receives TransportPaket_cls objects, either blocking
' or as cancellable tasks, and reports each transfer through start, progress and completed events.
Imports System.Threading

Namespace ClientCommunication
  Public Interface ISendAndReceive_cls
    Inherits IDisposable

    Sub Send(transportPaket As TransportPaket_cls, SenderMessage As String)
    Function SendAsync(transportPaket As TransportPaket_cls, SenderMessage As String, cancellationToken As CancellationToken) As Task
    Function Receive(timeout As TimeSpan, ReceiverMessage As String) As TransportPaket_cls
    Function ReceiveAsync(timeout As TimeSpan, ReceiverMessage As String, cancellationToken As CancellationToken) As Task(Of TransportPaket_cls)

    Event SendStart(transportPaket As TransportPaket_cls, progress As SendAndReceiveProgress)
    ''' <summary>
    ''' The ByRef flag lets a handler pass True back to the code raising the event, which is how a
    ''' listener can ask for the transfer to be abandoned.
    ''' </summary>
    Event SendProgress(transportPaket As TransportPaket_cls, progress As SendAndReceiveProgress, ByRef abortTransmission As Boolean)
    Event SendCompleted(transportPaket As TransportPaket_cls, progress As SendAndReceiveProgress)
    Event ReceiveStart(progress As SendAndReceiveProgress)
    Event ReceiveProgress(progress As SendAndReceiveProgress, ByRef abortTransmission As Boolean)
    Event WaitingForObjectNotify(ByRef abort As Boolean)
    ''' <summary>
    ''' Events have no return value, so the handler writes the current service into the ByRef
    ''' argument for the raiser to read.
    ''' </summary>
    Event JobControlServiceCurrentGet(ByRef JobControl_ServiceCurrent As JobControl_Services_enum)
    Event ReceiveCompleted(transportPaket As TransportPaket_cls, progress As SendAndReceiveProgress)
  End Interface

End Namespace
