' Holds one snapshot of a charger's identity, versions, algorithm slots and charging measurements,
' and turns it into report text and LED states. Clear, which the constructor calls, resets only
' the serial number, the four versions, the algorithm list and the connection state; the numeric
' measurement fields keep their current values. ToString chooses what to print from ChargerState.
' GetChargerLEDStates works only from its arguments and never reads the fields.
Imports System
Imports System.IO

Namespace Communications

    Public Class ChargerStatus

#Region "Member variables"

        Public SerialNumber As String
        Public Firmware As DQVersion
        Public Software As DQVersion
        Public CanFirmware As DQVersion
        Public CanSoftware As DQVersion
        ''' <summary>
        ''' The list is created once with the object, and Clear empties it in place rather than
        ''' replacing it.
        ''' </summary>
        Public AlgorithmList As New AlgorithmSlotList
        Public DCCurrent As String
        Public DCVoltage As String
        Public Temperature As String
        Public ElapsedTime As String
        ''' <summary>
        ''' This value decides which block ToString prints.
        ''' </summary>
        Public ChargerState As ChargerConnect
        Public bValidActiveCharge As Boolean = False
        Public nAlgState As Integer = 0
        Public nChargeStatus As Integer = 0
        Public nChgFltPattern As Integer = 0
        Public nDurationSec As Integer = 0
        Public nChgExceptions As Integer = 0
        Public nEventID As Integer = 0
        Public dVoltageRef As Double = 0
        Public dCurrentRef As Double = 0
        Public dVoltageBattFiltered As Double = 0
        Public dCurrentSenseFiltered As Double = 0
        Public dInternalTempC As Double = 0
        Public nBatteryTempRaw As Integer = 0
        Public dBatteryTempC As Double = 0
        Public dAmpHours As Double = 0
        Public nPerCellFactor As Integer = 0
        Public dVoltageTempCompBatt As Double = 0
        Public nTerminationReason As Integer = 0
        Public nFirstChargeEvent As Integer = 0
        Public nLastChargeEvent As Integer = 0
        Public nFirstSystemEvent As Integer = 0
        Public nLastSystemEvent As Integer = 0
        Public nHardwareVersion As Integer = 0
        Public nStackSpaceRemaining As Integer = 0
        Public dGeneralAH As Double = 0
        Public nFirstNonZeroEventID As Integer = 0

#End Region

#Region "ChargeStatus Specific Functions"

        Public Enum ChargerConnect As Integer
            NotConnected = 0
            FirmwareOnly = 1
            FirmwareAndSoftware = 2
            Programming = 3
            Uploading = 4
        End Enum

        Public Sub New()
            Clear()
        End Sub

        Public Sub Clear()
            With Me
                .SerialNumber = ""
                .Firmware = New DQVersion
                .Software = New DQVersion
                .CanFirmware = New DQVersion
                .CanSoftware = New DQVersion
                ' The list instance is kept, so any reference to it held elsewhere sees it
                ' emptied.
                .AlgorithmList.Clear()
                .ChargerState = ChargerConnect.NotConnected
            End With
        End Sub

        Public Overrides Function ToString() As String
            ' Returns a string that is suitable for reporting to the user
            Dim sw As New StringWriter

            ' Provide no information unless the state is FirmwareAndSoftware
            Select Case ChargerState
                Case ChargerConnect.FirmwareAndSoftware
                    sw.WriteLine("Serial Number: {0}", SerialNumber)
                    sw.WriteLine("Firmware:      {0}", Firmware)
                    sw.WriteLine("Software:      {0}", Software)
                    sw.WriteLine("Elapsed:       {0}", ElapsedTime)
                    ' The CAN versions appear when either one is valid, and then both are printed,
                    ' so an unset one shows as ?.??.
                    If CanFirmware.IsValid() Or CanSoftware.IsValid() Then
                        sw.WriteLine("CAN Firmware:  {0}", CanFirmware)
                        sw.WriteLine("CAN Software:  {0}", CanSoftware)
                    End If
                    ' When no slot is flagged, Selected returns a placeholder with Id 0, so
                    ' IsValid fails and ???? is printed; otherwise the list is scanned again to
                    ' get the Id.
                    If AlgorithmList.Selected().IsValid Then
                        Dim ident As AlgoIdent = AlgoIdent.GetSingleton()
                        Dim algId As Integer = AlgorithmList.Selected().Id
                        ' The vbCrLf argument moves the Id and the text from AlgoIdent.GetInfo
                        ' onto the line after the Algorithm: label.
                        sw.WriteLine("Algorithm:{0}  {1} - {2}", vbCrLf, algId, ident.GetInfo(algId))
                    Else
                        sw.WriteLine("Algorithms:    ????")
                    End If
                Case ChargerConnect.FirmwareOnly
                    sw.WriteLine("Serial Number: {0}", SerialNumber)
                    sw.WriteLine("Firmware:      {0}", Firmware)
                    sw.WriteLine("No Valid Software Detected")
                    If CanFirmware.IsValid() Or CanSoftware.IsValid() Then
                        sw.WriteLine("CAN Firmware:  {0}", CanFirmware)
                        sw.WriteLine("CAN Software:  {0}", CanSoftware)
                    End If
                Case ChargerConnect.NotConnected
                    sw.WriteLine("No Charger Detected")
                Case ChargerConnect.Programming
                    sw.WriteLine("Serial Number: {0}", SerialNumber)
                    sw.WriteLine("Firmware:      {0}", Firmware)
                    If CanFirmware.IsValid() Or CanSoftware.IsValid() Then
                        sw.WriteLine("CAN Firmware:  {0}", CanFirmware)
                        sw.WriteLine("CAN Software:  {0}", CanSoftware)
                    End If
                    sw.WriteLine("Programming...")
                ' Uploading prints Downloading..., while Programming prints Programming...; a
                ' ChargerState outside the enum matches no Case and yields an empty string.
                Case ChargerConnect.Uploading
                    sw.WriteLine("Serial Number: {0}", SerialNumber)
                    sw.WriteLine("Firmware:      {0}", Firmware)
                    If CanFirmware.IsValid() Or CanSoftware.IsValid() Then
                        sw.WriteLine("CAN Firmware:  {0}", CanFirmware)
                        sw.WriteLine("CAN Software:  {0}", CanSoftware)
                    End If
                    sw.WriteLine("Downloading...")
            End Select
            Return sw.ToString()
        End Function


        ''' <summary>
        ''' Sets the four LED outputs from a fault count, charge status bits and exception bits; the
        ''' nChargeStatus parameter hides the field of the same name. statePerc100 and statePerc80
        ''' are written only when one of the tested status bits is set, so with none set the
        ''' caller's values stay as they were.
        ''' </summary>
        Public Sub GetChargerLEDStates(ByVal nFaults As Integer, ByVal nChargeStatus As Integer, ByVal nExceptions As Integer, ByRef statePerc100 As QuiqCharger.LightActionSelection, ByRef statePerc80 As QuiqCharger.LightActionSelection, ByRef stateAC As QuiqCharger.LightActionSelection, ByRef stateFaults As QuiqCharger.LightActionSelection)
            ' Fault LED display
            If nFaults > 0 Then
                ' Any positive fault count lights the fault LED solid; zero or a negative count
                ' turns it off.
                stateFaults = QuiqCharger.LightActionSelection.Solid
            Else
                stateFaults = QuiqCharger.LightActionSelection.Off
            End If

            ' Battery status LEDS ............................
            If (nChargeStatus And QuiqCharger.ChargeStatus.Inactive) > 0 Then
                ' The status checks run in order and each later match overwrites the earlier ones,
                ' so the last set bit in this order wins: with GreaterThan80 and Complete both
                ' set, the 80% LED ends Off and the 100% LED Solid.
                statePerc100 = QuiqCharger.LightActionSelection.Off
                statePerc80 = QuiqCharger.LightActionSelection.Off
            End If

            If (nChargeStatus And QuiqCharger.ChargeStatus.LessThan80) > 0 Then
                statePerc100 = QuiqCharger.LightActionSelection.Off
                statePerc80 = QuiqCharger.LightActionSelection.Off
            End If

            If (nChargeStatus And QuiqCharger.ChargeStatus.GreaterThan80) > 0 Then
                statePerc100 = QuiqCharger.LightActionSelection.Off
                statePerc80 = QuiqCharger.LightActionSelection.Solid
            End If

            If (nChargeStatus And QuiqCharger.ChargeStatus.Resting) > 0 Then
                statePerc100 = QuiqCharger.LightActionSelection.Off
                statePerc80 = QuiqCharger.LightActionSelection.Flash
            End If

            If (nChargeStatus And QuiqCharger.ChargeStatus.Finishing) > 0 Then
                statePerc100 = QuiqCharger.LightActionSelection.Flash
                statePerc80 = QuiqCharger.LightActionSelection.Off
            End If

            If (nChargeStatus And QuiqCharger.ChargeStatus.Complete) > 0 Then
                statePerc100 = QuiqCharger.LightActionSelection.Solid
                statePerc80 = QuiqCharger.LightActionSelection.Off
            End If

            If (nChargeStatus And QuiqCharger.ChargeStatus.PowerSupplyMode) > 0 Then
                ' PowerSupplyMode is checked last, so when its bit is set both LEDs flash,
                ' whatever other bits are present.
                statePerc100 = QuiqCharger.LightActionSelection.Flash
                statePerc80 = QuiqCharger.LightActionSelection.Flash
            End If

            ' AC LED display ............................
            If (nExceptions And QuiqCharger.ChargeExceptions.ACOutOfRange) > 0 Then
                ' ACOutOfRange takes priority over ACBrownOut; with neither bit set, the AC LED is
                ' solid.
                stateAC = QuiqCharger.LightActionSelection.Off
            ElseIf (nExceptions And QuiqCharger.ChargeExceptions.ACBrownOut) > 0 Then
                stateAC = QuiqCharger.LightActionSelection.Flash
            Else
                stateAC = QuiqCharger.LightActionSelection.Solid
            End If

        End Sub

#End Region

    End Class


End Namespace
