Option Explicit On
Option Strict On

Namespace Communications
''' <summary>
''' Base for a serial port. Request holds a lock on this instance for the whole send and receive, so
''' exchanges from different threads never interleave.
''' </summary>
Public MustInherit Class AbstractPort
    Implements IDisposable

    Public Const CFG_PORTNAME As String = "PORTNAME"
    Private Const LARGE_READ As Integer = 1024
    Protected log As ErrorLog
    ''' <summary>
    ''' True means the port hears its own transmission. A full duplex port sets this to False.
    ''' </summary>
    Protected SingleWireLink As Boolean = True

    Protected Sub New(ByVal derivedClassName As String)
        log = New ErrorLog(derivedClassName)
    End Sub

    ''' <summary>
    ''' Makes retries + 1 attempts at most; for example, retries = 2 gives three. It retries only
    ''' when the reply is empty. A send or receive error ends the loop at once. A length of 0 reads
    ''' up to LARGE_READ bytes.
    ''' </summary>
    Public Overridable Function Request(ByVal messageTx As Byte(), ByRef messageRx As Byte(), ByVal length As Integer, ByVal retries As Integer) As ErrorCodes
        Dim result As ErrorCodes = ErrorCodes.Success
        SyncLock Me
            For count As Integer = 0 To retries
                If count > 0 Then log.WriteLine("Retry #{0}.", count)
                ' Drops leftover input so stale bytes are not taken as this reply.
                DiscardInBuffer()
                result = SendMessage(messageTx)
                If result <> ErrorCodes.Success Then Exit For
                If length = 0 Then
                    result = ReceiveMessage(messageRx, LARGE_READ)
                ElseIf SingleWireLink Then
                    '   the tx data has been echoed
                    result = ReceiveMessage(messageRx, length + messageTx.Length)
                    If messageRx.Length >= messageTx.Length Then
                        '   strip TxData off the front of RxData
                        Dim newLen As Integer = messageRx.Length - messageTx.Length
                        If (newLen >= 0) Then
                            Dim temp(newLen - 1) As Byte
                            Array.ConstrainedCopy(messageRx, messageTx.Length, temp, 0, newLen)
                            messageRx = temp  '   reassign to the smaller array
                        End If
                    End If
                Else
                    '   full duplex link
                    result = ReceiveMessage(messageRx, length)
                End If
                If result <> ErrorCodes.Success Then Exit For
                ' A non-empty reply ends the loop. An empty one with Success triggers the next
                ' attempt.
                If messageRx.Length > 0 Then Exit For
            Next
        End SyncLock
        ' The result of the last attempt. After all retries this can be Success with an empty
        ' messageRx.
        Return result
    End Function

    Protected Friend MustOverride Sub DiscardInBuffer()
    Public MustOverride Function Configure(ByVal config As ConfigureDictionary) As ErrorCodes
    Public MustOverride Function GetPortNames() As List(Of String)
    Public MustOverride Function ReceiveMessage(ByRef message As Byte(), ByVal length As Integer) As ErrorCodes
    Public MustOverride Function SendMessage(ByVal message As Byte()) As ErrorCodes
    Public MustOverride Function GetConfiguration() As ConfigureDictionary

#Region " IDisposable Support "
    '	Do not change or add Overridable to these methods.
    '	Put cleanup code in Dispose(ByVal disposing As Boolean).
    Private disposedValue As Boolean = False		' To detect redundant calls

    Protected Overridable Sub FreeUnmanagedResources()
        '   Free the object's unmanaged resources
    End Sub
    Protected Overridable Sub FreeSharedUnmanagedResources()
        '   Free the class's shared unmanaged resources
    End Sub
    Protected Friend Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                '   free other state (managed objects)
                FreeUnmanagedResources()
            End If

            '   free your own state (unmanaged objects)
            FreeSharedUnmanagedResources()
        End If
        Me.disposedValue = True
    End Sub

    '	This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        '	Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
