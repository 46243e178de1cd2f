' Turns BLE GATT notifications from several device families into one byte stream, and releases the
' connection on dispose. Each region holds WithEvents characteristic fields. When a read field is
' given a characteristic, its Handles clause hooks ValueChanged. Every handler copies the payload,
' adds its length to the shared DataCounter and raises DataReceived, so consumers see the same
' event whichever family is connected. Dispose(Boolean) runs its cleanup once, releasing the
' device and then the service.
Imports Windows.Devices
Imports Windows.Devices.Bluetooth
Imports Windows.Devices.Bluetooth.GenericAttributeProfile
Imports Windows.Security.Cryptography
Imports System.Runtime.InteropServices.WindowsRuntime

Namespace Download
    Partial Public Class BluetoothLE
        Implements IDisposable

#Region "Oceanic"

        ''' <summary>
        ''' Because the field is declared WithEvents, assigning a characteristic to it attaches the
        ''' handler below. Assigning another value or Nothing detaches the previous one, so only the
        ''' current characteristic feeds data.
        ''' </summary>
        Private WithEvents Oceanic_Read_Character As GattCharacteristic
        Private Sub Oceanic_Read_Character_ValueChanged(sender As GattCharacteristic, args As GattValueChangedEventArgs) Handles Oceanic_Read_Character.ValueChanged

            ' ToArray copies the notification's IBuffer into a new byte array, so the array passed
            ' on does not share the buffer.
            Dim ReadBytes() As Byte = args.CharacteristicValue.ToArray()

            ' DataCounter is shared by every handler in this file and keeps a running byte total.
            ' For example, two notifications of 20 and 7 bytes add 27. An empty notification adds
            ' zero but still raises DataReceived with an empty array.
            DataCounter += ReadBytes.Length
            RaiseEvent DataReceived(ReadBytes)

        End Sub

#End Region

#Region "Apeks"

        ''' <summary>
        ''' The write fields have no handlers in this file, so only the matching read
        ''' characteristic's notifications reach DataReceived.
        ''' </summary>
        Private WithEvents Apeks_Write_Character As GattCharacteristic
        Private WithEvents Apeks_Read_Character As GattCharacteristic

        Private Sub Apeks_Read_Character_ValueChanged(sender As GattCharacteristic, args As GattValueChangedEventArgs) Handles Apeks_Read_Character.ValueChanged

            Dim ReadBytes() As Byte = args.CharacteristicValue.ToArray()

            DataCounter += ReadBytes.Length
            RaiseEvent DataReceived(ReadBytes)

        End Sub

#End Region

#Region "Cressi"

        Private WithEvents Cressi_Write_Character As GattCharacteristic
        Private WithEvents Cressi_Read_Character As GattCharacteristic
        Private Sub Cressi_Read_Character_ValueChanged(sender As GattCharacteristic, args As GattValueChangedEventArgs) Handles Cressi_Read_Character.ValueChanged

            Dim ReadBytes() As Byte = args.CharacteristicValue.ToArray()

            DataCounter += ReadBytes.Length
            RaiseEvent DataReceived(ReadBytes)

        End Sub

#End Region

#Region "Ratio"

        Private WithEvents Ratio_Write_Character As GattCharacteristic
        Private WithEvents Ratio_Read_Character As GattCharacteristic
        Private Sub Ratio_Read_Character_ValueChanged(sender As GattCharacteristic, args As GattValueChangedEventArgs) Handles Ratio_Read_Character.ValueChanged

            Dim ReadBytes() As Byte = args.CharacteristicValue.ToArray()

            DataCounter += ReadBytes.Length
            RaiseEvent DataReceived(ReadBytes)

        End Sub

#End Region

#Region "McLean"

        Private WithEvents McLean_Write_Character As GattCharacteristic
        Private WithEvents McLean_Read_Character As GattCharacteristic
        Private Sub McLean_Read_Character_ValueChanged(sender As GattCharacteristic, args As GattValueChangedEventArgs) Handles McLean_Read_Character.ValueChanged

            Dim ReadBytes() As Byte = args.CharacteristicValue.ToArray()

            DataCounter += ReadBytes.Length
            RaiseEvent DataReceived(ReadBytes)

        End Sub

#End Region

#Region "DeepSix"

        ''' <summary>
        ''' This region declares a single characteristic field rather than a write/read pair, and
        ''' its notifications are forwarded in the same way.
        ''' </summary>
        Private WithEvents DeepSix_Character As GattCharacteristic
        Private Sub DeepSix_Character_ValueChanged(sender As GattCharacteristic, args As GattValueChangedEventArgs) Handles DeepSix_Character.ValueChanged

            Dim ReadBytes() As Byte = args.CharacteristicValue.ToArray()

            DataCounter += ReadBytes.Length
            RaiseEvent DataReceived(ReadBytes)

        End Sub

#End Region

#Region "Deepblu"

        Private WithEvents Deepblu_Write_Character As GattCharacteristic
        Private WithEvents Deepblu_Read_Character As GattCharacteristic
        ''' <summary>
        ''' The repeated word in the method name has no effect, because the Handles clause, not the
        ''' name, binds the method to the event.
        ''' </summary>
        Private Sub Deepblu_Read_Character_Character_ValueChanged(sender As GattCharacteristic, args As GattValueChangedEventArgs) Handles Deepblu_Read_Character.ValueChanged

            Dim ReadBytes() As Byte = args.CharacteristicValue.ToArray()

            DataCounter += ReadBytes.Length
            RaiseEvent DataReceived(ReadBytes)

        End Sub

#End Region

#Region "Divesoft"

        Private WithEvents Divesoft_Write_Character As GattCharacteristic
        Private WithEvents Divesoft_Read_Character As GattCharacteristic
        Private Sub Divesoft_Read_Character_Character_ValueChanged(sender As GattCharacteristic, args As GattValueChangedEventArgs) Handles Divesoft_Read_Character.ValueChanged

            Dim ReadBytes() As Byte = args.CharacteristicValue.ToArray()

            DataCounter += ReadBytes.Length
            RaiseEvent DataReceived(ReadBytes)

        End Sub

#End Region

#Region "IDisposable Support"

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' The disposedValue flag makes repeated Dispose calls no-ops, so the device and
            ' service are not disposed twice and the status message is raised at most once.
            If Not Me.disposedValue Then
                If disposing Then
                    ' Each object is disposed only if it was created. The device is released
                    ' before the service.
                    If BluetoothDevice IsNot Nothing Then BluetoothDevice.Dispose()
                    If GattService IsNot Nothing Then GattService.Dispose()

                    ' The status event is raised only on the explicit disposing path.
                    RaiseEvent StatusChanged("INFO: BLE disposed")

                End If

            End If
            ' The flag is set even when disposing is False, so later calls skip cleanup.
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
        End Sub

#End Region

    End Class
End Namespace
