' Base class for battery-charger drivers that talk through an AbstractProtocol, whose Port object
' also serves as the lock for a whole status query. The metadata and programming methods are
' overridable defaults that only log and return a placeholder value or ProgrammingFailure.
' GetStatus combines SerialNumber, Firmware, Software and Algorithms into one ChargerStatus.
' ProgramEncFiles feeds each file to ProgramEncFile in turn.
Option Explicit On
Option Strict On

Imports System.ComponentModel

Namespace Communications
Public MustInherit Class AbstractCharger
    Implements IDisposable

    ''' <summary>
    ''' Set once by the derived constructor; GetStatus locks on its Port, so it must be non-null
    ''' before GetStatus runs.
    ''' </summary>
    Protected m_protocol As AbstractProtocol
    Public Slave As Byte
    Protected log As ErrorLog

    Protected Sub New(ByVal derivedClassName As String, ByVal ap As AbstractProtocol)
        log = New ErrorLog(derivedClassName)
        m_protocol = ap
    End Sub

    Public ReadOnly Property Protocol() As AbstractProtocol
        Get
            Return m_protocol
        End Get
    End Property

#Region " Charger Events "
    Public Event CompletedChargerUpload(ByVal uploadTime As DateTime)
    ''' <summary>
    ''' Overridable hook that raises CompletedChargerUpload; an override must call this base method
    ''' or raise the event itself, or subscribers are not notified.
    ''' </summary>
    Public Overridable Sub CompletedReadingEvents(ByVal uploadTime As DateTime)
        RaiseEvent CompletedChargerUpload(uploadTime)
    End Sub
#End Region

#Region " Meta Data "
    Public Overridable Function Algorithms() As AlgorithmSlotList
        log.WriteLine("Algorithms() not implemented")
        Return New AlgorithmSlotList()
    End Function
    Public Overridable Function Firmware() As DQVersion
        log.WriteLine("Firmware() not implemented")
        Return New DQVersion()
    End Function
    ''' <summary>
    ''' The state only moves forward: a non-empty serial number gives FirmwareOnly, and a valid
    ''' software version then gives FirmwareAndSoftware plus the algorithm list. Any exception from
    ''' these queries sets NotConnected, but fields filled before the exception keep their values.
    ''' </summary>
    Public Overridable Function GetStatus() As ChargerStatus
        Dim status As New ChargerStatus
        ' AbstractPort.Request also locks on the port instance, so this holds one monitor for the
        ' whole query sequence; the nested lock on the same thread re-enters and does not block.
        SyncLock Protocol.Port
            log.WriteLine("Get Charger Status")
            Try
                status.SerialNumber = SerialNumber()
                status.Firmware = Firmware()
                ' The default SerialNumber returns "Not Available", which is non-empty, so a class
                ' that does not override it still reaches FirmwareOnly.
                If status.SerialNumber <> "" Then
                    status.ChargerState = ChargerStatus.ChargerConnect.FirmwareOnly
                    status.Software = Software()
                    If status.Software.IsValid Then
                        status.ChargerState = ChargerStatus.ChargerConnect.FirmwareAndSoftware
                        status.AlgorithmList = Algorithms()
                    End If
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.Message)
                status.ChargerState = ChargerStatus.ChargerConnect.NotConnected
            End Try
        End SyncLock
        Return status
    End Function
    Public Overridable Function SerialNumber() As String
        log.WriteLine("SerialNumber() not implemented")
        Return "Not Available"
    End Function
    Public Overridable Function Software() As DQVersion
        log.WriteLine("Software() not implemented")
        Return New DQVersion()
    End Function
#End Region

#Region " Programming "
    ''' <summary>
    ''' Stops at the first result that is not Success and returns it; an empty list returns Success.
    ''' The worker and event args are passed unchanged to each call.
    ''' </summary>
    Public Function ProgramEncFiles(ByVal encs As EncFileList, ByVal worker As BackgroundWorker, ByVal e As DoWorkEventArgs) As ProgrammingResult
        Dim result As ProgrammingResult = ProgrammingResult.Success
        For Each enc As EncFile In encs
            result = ProgramEncFile(enc, worker, e)
            If result <> ProgrammingResult.Success Then Exit For
        Next
        Return result
    End Function
    ''' <summary>
    ''' With this default, ProgramEncFiles stops after the first file and reports
    ''' ProgrammingFailure.
    ''' </summary>
    Public Overridable Function ProgramEncFile(ByVal enc As EncFile, ByVal worker As BackgroundWorker, ByVal e As DoWorkEventArgs) As ProgrammingResult
        log.WriteLine("ProgramEncFile() not implemented")
        Return ProgrammingResult.ProgrammingFailure
    End Function
    Public Overridable Function RemoveAlgorithms(ByVal algorithmList As AlgorithmSlotList, ByVal worker As BackgroundWorker, ByVal e As DoWorkEventArgs) As ProgrammingResult
        log.WriteLine("RemoveAlgorithms() not implemented")
        Return ProgrammingResult.ProgrammingFailure
    End Function
    Public Overridable Function SetDefaultAlgorithm(ByVal algId As Integer) As ProgrammingResult
        log.WriteLine("SetDefaultAlgorithm() not implemented")
        Return ProgrammingResult.ProgrammingFailure
    End Function
    Public Overridable Function GetEvents(ByVal worker As BackgroundWorker, ByVal e As DoWorkEventArgs) As ProgrammingResult
        log.WriteLine("GetEvents() not implemented")
        Return ProgrammingResult.ProgrammingFailure
    End Function
#End Region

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

    ''' <summary>
    ''' Dispose(True) calls both hooks, while Dispose(False) calls only the shared one;
    ''' disposedValue makes every later call do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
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
