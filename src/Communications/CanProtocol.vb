' Carries register reads and writes to a slave over CAN using extended frames, with one request
' and one reply per register. Each request ID comes from GenerateCanId with direction 0, and
' Filter first narrows reception to the matching direction-1 reply ID. Replies are decoded back
' into the same TCLightMsg, and ExtractException takes the status from the first data byte. Both
' loops stop at the first failure and return that code as an Integer; an empty list returns
' Success.
Imports System
Imports TorvaNo.Communications.PCANLight


Namespace Communications

    Public Class CanProtocol
        Inherits AbstractProtocol

        Public Enum ExceptionCode As Integer
            UnknownFailure = -1
            Success = 0
            IllegalFunction = 1
            IllegalDataAddress = 2
            IllegalDataValue = 3
            SlaveDeviceFailure = 4
            SlaveDataCommunicationError = 10
        End Enum

#Region "Member Variables"

        ''' <summary>
        ''' This is the shared base for every request and reply ID; GenerateCanId keeps only its low
        ''' 17 bits, moved up to start at bit 12.
        ''' </summary>
        Public DQ_CAN_ID As Integer = &H12345

#End Region

#Region "CanProtocol Specific Functions"

        Public Sub Filter(ByVal canId As Integer)
            ' The from and to IDs are equal, so only one extended ID passes the USB hardware
            ' filter.
            CANLight.MsgFilter(HardwareType.USB, CType(canId, UInt32), CType(canId, UInt32), FramesType.INIT_TYPE_EX)
        End Sub

        Public Function GenerateCanId(ByVal constant As Integer, ByVal slave As Integer, ByVal direction As Integer, ByVal register As Integer) As Integer
            ' Packs constant into bits 12-28, slave into bits 8-11, direction into bit 7 and
            ' register into bits 0-6, with excess bits masked off, so slave 18 acts as 2. For
            ' example, constant 1, slave 2, direction 1 and register 5 give &H1000 + &H200 + &H80
            ' + 5 = &H1285.
            Dim fullId As Integer = (constant * &H1000 And &H1FFFF000) + (slave * &H100 And &HF00) + (direction * &H80 And &H80) + (register And &H7F)
            Return fullId
        End Function

        Public Function ExtractException(ByVal msg As TCLightMsg) As ExceptionCode
            ExtractException = ExceptionCode.UnknownFailure
            ' An empty reply keeps UnknownFailure; otherwise the first byte is cast to
            ' ExceptionCode, so a byte such as 7 yields an unnamed code that still differs from
            ' Success.
            If msg.Len >= 1 Then
                Try
                    ExtractException = CType(msg.DATA(0), ExceptionCode)
                Catch ex As Exception
                    ExtractException = ExceptionCode.UnknownFailure
                End Try
            End If
        End Function

#End Region

#Region "Inherited Methods"

        Public Sub New()
            MyBase.New("CanProtocol")
        End Sub

        Public Overrides Function ReadRegisters(ByVal slave As Integer, ByRef registers As RegisterList) As Integer
            Dim result As ExceptionCode = ExceptionCode.Success
            Dim register As Register

            For Each register In registers
                Dim transmitMsg As New TCLightMsg
                Dim receiveData As Byte()

                transmitMsg.MsgType = MsgTypes.MSGTYPE_EXTENDED
                transmitMsg.ID = GenerateCanId(DQ_CAN_ID, slave, 0, register.address)
                ' RTR frame has no data
                transmitMsg.Len = 0
                ReDim receiveData(0)

                ' The filter is set to this register's reply ID before the request, so only its
                ' answer is received.
                Filter(GenerateCanId(DQ_CAN_ID, slave, 1, register.address))

                If Port.Request(transmitMsg.ToDataBytes(), receiveData, 3, 0) <> ErrorCodes.Success Then
                    result = ExceptionCode.UnknownFailure
                    ' Registers before the failing one keep their newly read values, and later
                    ' ones are left untouched.
                    Exit For
                Else
                    ' The reply bytes are decoded into transmitMsg, which is reused as the
                    ' received message.
                    If transmitMsg.FromDataBytes(receiveData) Then
                        result = ExtractException(transmitMsg)
                        If result = ExceptionCode.Success Then
                            ' For example, data bytes 00 01 2C give 1*256 + &H2C = 300, which is
                            ' stored into the Register object held by the caller's list.
                            If transmitMsg.Len = 3 Then
                                ' Since the length of the received message is 3 bytes:
                                ' 1 byte for the exception code and 2 bytes for the register
                                ' value, we'll extract the value here.
                                register.value = transmitMsg.DATA(1) * 256 + transmitMsg.DATA(2)
                            Else
                                ' Expected to receive a response with 3 bytes
                                result = ExceptionCode.UnknownFailure
                                Exit For
                            End If
                        Else
                            ' The exception is already set, so exit the loop
                            Exit For
                        End If
                    Else
                        result = ExceptionCode.UnknownFailure
                        Exit For
                    End If
                End If
            Next
            Return result
        End Function

        Public Overrides Function WriteRegisters(ByVal slave As Integer, ByRef registers As RegisterList) As Integer
            Dim result As ExceptionCode = ExceptionCode.Success
            Dim register As Register

            For Each register In registers
                Dim transmitMsg As New TCLightMsg
                Dim receiveData As Byte()

                With transmitMsg
                    .MsgType = MsgTypes.MSGTYPE_EXTENDED

                    .ID = GenerateCanId(DQ_CAN_ID, slave, 0, register.address)
                    .Len = 2
                    ' The value is sent high byte first, so 300 becomes DATA(0)=1 and
                    ' DATA(1)=&H2C; only its low 16 bits are sent.
                    .DATA(0) = CByte((register.value \ 256) And &HFF)
                    .DATA(1) = CByte(register.value And &HFF)
                End With

                ReDim receiveData(0)

                Filter(GenerateCanId(DQ_CAN_ID, slave, 1, register.address))

                If Port.Request(transmitMsg.ToDataBytes(), receiveData, 1, 0) <> ErrorCodes.Success Then
                    result = ExceptionCode.UnknownFailure
                    Exit For
                Else
                    If transmitMsg.FromDataBytes(receiveData) Then
                        result = ExtractException(transmitMsg)
                        ' On success, any reply length is accepted, since only the first byte is
                        ' checked.
                        If result = ExceptionCode.Success Then
                            ' Expected to receive a response with 1 byte as the error code
                        Else
                            Exit For
                        End If
                    Else
                        result = ExceptionCode.UnknownFailure
                        Exit For
                    End If
                End If
            Next
            Return result
        End Function

#End Region

    End Class

End Namespace
