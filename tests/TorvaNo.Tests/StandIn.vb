Imports System.IO
Imports TorvaNo.Communications

''' <summary>Runs the charger stand-in in-process and points the dongle and CAN stand-ins at it.</summary>
Public Class StandIn
    Implements IDisposable

    ''' <summary>The README example's charger state (example/charger.txt): a QuiQ charger with
    ''' algorithms 5 (current) and 42 in slots 0 and 1, and a Qmax charger.</summary>
    Public Shared ReadOnly QuiqState As String = File.ReadAllText("charger.txt") & vbLf

    ''' <summary>
    ''' The serial number that tests expect the charger in the base state to report.
    ''' </summary>
    Public Const SerialNumber As String = "123456.12345X123456789"

    Public ReadOnly Charger As ChargerStandIn
    ''' <summary>
    ''' Every PortMaster handed out by Port, so that Dispose can close them all before the charger.
    ''' </summary>
    Private ReadOnly ports As New List(Of AbstractPort)

    Public Sub New(Optional ByVal state As String = Nothing)
        Dim path As String = IO.Path.GetTempFileName()
        File.WriteAllText(path, If(state, QuiqState))
        Charger = New ChargerStandIn(path)
        ' The environment variables are set only after Start, because they carry the QuiqPort and
        ' QmaxPort values it provides.
        Charger.Start(0, 0)
        ' These variables are process-wide, so each StandIn replaces the values of the one before
        ' and Dispose clears them.
        Environment.SetEnvironmentVariable("FTD2XX_STANDIN", "127.0.0.1:" & Charger.QuiqPort)
        Environment.SetEnvironmentVariable("PCAN_STANDIN", "127.0.0.1:" & Charger.QmaxPort)
    End Sub

    ''' <summary>A PortMaster configured as a caller does, with the name GetPortNames gives.</summary>
    Public Function Port(ByVal prefix As String, Optional ByVal config As ConfigureDictionary = Nothing) As PortMaster
        Dim pm As New PortMaster
        ports.Add(pm)
        If config Is Nothing Then config = New ConfigureDictionary
        If Not config.ContainsKey(AbstractPort.CFG_PORTNAME) Then
            ' When the caller gives no name, the first listed port starting with the prefix is
            ' used, and First throws if none matches.
            config(AbstractPort.CFG_PORTNAME) = pm.GetPortNames().First(Function(n) n.StartsWith(prefix))
        End If
        ' Configure is asserted here so that a setup failure fails the test at its cause.
        Xunit.Assert.Equal(ErrorCodes.Success, pm.Configure(config))
        Return pm
    End Function

    Public Function Quiq() As QuiqCharger
        ' Each call builds a new protocol and port, so two chargers from one StandIn do not share
        ' a connection.
        Return New QuiqCharger(New ModbusProtocol With {.Port = Port("DQCOM-")})
    End Function

    Public Function Qmax() As QmaxCharger
        Dim charger As New QmaxCharger
        ' QmaxCharger creates its own protocol, so only the port is set on it.
        charger.Protocol.Port = Port("PCAN-")
        Return charger
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p As AbstractPort In ports
            p.Dispose()
        Next
        Charger.Dispose()
        Environment.SetEnvironmentVariable("FTD2XX_STANDIN", Nothing)
        Environment.SetEnvironmentVariable("PCAN_STANDIN", Nothing)
    End Sub
End Class

''' <summary>Passes each request on to another port, except those the rule picks: they fail as on
''' a lost line.</summary>
Public Class FailingPort
    Inherits AbstractPort
    ''' <summary>
    ''' Every call that is not refused goes to this port.
    ''' </summary>
    Private ReadOnly inner As AbstractPort
    ''' <summary>
    ''' Decides from the outgoing bytes whether a request fails.
    ''' </summary>
    Private ReadOnly fails As Func(Of Byte(), Boolean)

    Public Sub New(ByVal inner As AbstractPort, ByVal fails As Func(Of Byte(), Boolean))
        MyBase.New("FailingPort")
        Me.inner = inner
        Me.fails = fails
    End Sub

    ''' <summary>
    ''' A refused request never reaches the inner port, and messageRx is left as it is; only Request
    ''' is filtered, so direct SendMessage and ReceiveMessage calls always pass through.
    ''' </summary>
    Public Overrides Function Request(ByVal messageTx As Byte(), ByRef messageRx As Byte(), ByVal length As Integer, ByVal retries As Integer) As ErrorCodes
        If fails(messageTx) Then Return ErrorCodes.Failure
        Return inner.Request(messageTx, messageRx, length, retries)
    End Function

    ''' <summary>
    ''' There is never any buffered input here, since all reads go to the inner port.
    ''' </summary>
    Protected Overrides Sub DiscardInBuffer()
    End Sub
    Public Overrides Function Configure(ByVal config As ConfigureDictionary) As ErrorCodes
        Return inner.Configure(config)
    End Function
    Public Overrides Function GetPortNames() As List(Of String)
        Return inner.GetPortNames()
    End Function
    Public Overrides Function GetConfiguration() As ConfigureDictionary
        Return inner.GetConfiguration()
    End Function
    Public Overrides Function SendMessage(ByVal message As Byte()) As ErrorCodes
        Return inner.SendMessage(message)
    End Function
    Public Overrides Function ReceiveMessage(ByRef message As Byte(), ByVal length As Integer) As ErrorCodes
        Return inner.ReceiveMessage(message, length)
    End Function
End Class
