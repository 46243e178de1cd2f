' Part of a Bluetooth LE download class: it holds helpers and GATT notification handlers.
' CheckDeviceName decides whether an advertised device name fits the currently selected
' ManufacturerName, and GetCharacteristicProperties turns a characteristic's property flags into
' readable text. Several WithEvents characteristic fields have ValueChanged handlers. The read
' handlers count the incoming bytes in DataCounter and pass them on through DataReceived, while
' the credits handler adds to CreditsRX. A handler only runs once its field holds a characteristic
' that is sending notifications.
Imports System.Runtime.InteropServices.WindowsRuntime
Imports System.Text.RegularExpressions
Imports Windows.Devices.Bluetooth.GenericAttributeProfile

Imports Alrevo.App.HelpfullFunctions
Imports Alrevo.Common
Imports Alrevo.Data
Imports Alrevo.Devices
Imports Alrevo.Download
Imports Alrevo.Files
Imports Alrevo.Settings

Namespace Download


    Partial Public Class BluetoothLE
#Region "Variables and Declarations"
        'Events

        'Buffers
#End Region

#Region "Helper functions for exploring services, characteristics and descriptors"
        ''' <summary>
        ''' Returns True only when Name fits the pattern listed under the current ManufacturerName.
        ''' Matching is case-sensitive, either by prefix or by exact equality. An unknown
        ''' manufacturer, or a name that fails its case's test, drops through to the final Return
        ''' False.
        ''' </summary>
        Private Function CheckDeviceName(ByVal Name As String) As Boolean
            Select Case ManufacturerName
                Case "Heinrichs Weikamp"
                    If Name.StartsWith("OSTC") OrElse Name.StartsWith("FROG") Then Return True
                Case "Shearwater"
                    If Name.StartsWith("Petrel") OrElse
                       Name.StartsWith("Perdix") OrElse
                       Name.StartsWith("NERD") OrElse
                       Name.StartsWith("Teric") OrElse
                       Name.StartsWith("Predator") OrElse
                       Name.StartsWith("Peregrine") OrElse
                       Name.StartsWith("Tern") Then Return True
                Case "Scubapro"
                    If Name.StartsWith("G2") OrElse
                       Name.StartsWith("Galileo") OrElse
                       Name.StartsWith("Aladin") OrElse
                       Name.StartsWith("HUD") OrElse
                       Name = "A1" OrElse
                       Name = "A2" OrElse
                       Name.StartsWith("Luna") Then Return True
                Case "Suunto"
                    If Name.StartsWith("EON") OrElse
                       Name.StartsWith("Suunto") Then Return True
                Case "Mares"
                    If Name.StartsWith("Mares") OrElse
                       Name.StartsWith("Sirius") Then Return True
                Case "Aqualung"
                    ' The pattern needs any two characters followed by six digits at the start of
                    ' the name. For example, "XY123456-1" matches, but "XY12345" has only five
                    ' digits and fails.
                    Return Regex.IsMatch(Name, "^..\d{6}")
                Case "Oceanic"
                    Return Regex.IsMatch(Name, "^..\d{6}")
                Case "Sherwood"
                    Return Regex.IsMatch(Name, "^..\d{6}")
                Case "Apeks"
                    Return Regex.IsMatch(Name, "^..\d{6}")
                Case "Ratio"
                    ' "DS123456" passes the pattern. "ds123456" does not, because the regex here
                    ' is case-sensitive.
                    If Regex.IsMatch(Name, "^DS\d{6}") OrElse
                    Name.StartsWith("IX5M") OrElse
                    Name.StartsWith("RATIO") Then Return True
                Case "Cressi"
                    If Name.StartsWith("CARTESIO_") OrElse
                       Name.StartsWith("GOA_") Then Return True
                Case "McLean"
                    If Name = "McLean Extreme" Then Return True
                Case "Tecdiving"
                    If Name.StartsWith("DiveComputer") Then Return True
                Case "Deep Six"
                    If Name = "EXCURSION" Then Return True
                Case "Crest"
                    If Name = "Crest-CR4" Then Return True
                Case "Genesis"
                    If Name = "CENTAURI" Then Return True
                Case "Tusa"
                    If Name = "TC1" Then Return True
                Case "Scorpena"
                    If Name = "ALPHA" Then Return True
                Case "Deepblu"
                    If Name = "COSMIQ" Then Return True
                Case "Oceans"
                    If Name = "S1" Then Return True
                Case "Divesoft"
                    If Name = "Freedom" OrElse Name = "Liberty" Then Return True
            End Select
            ' Reached by any manufacturer without a case, and by any case whose If test failed.
            Return False
        End Function

        ''' <summary>
        ''' Appends a label and a slash for each of five flags that is set, then removes the
        ''' trailing slash. For example, Read plus Notify builds "Read/Notify/" and returns
        ''' "Read/Notify". Flags outside these five are ignored, and with none of them set the
        ''' result is an empty string.
        ''' </summary>
        Private Function GetCharacteristicProperties(ByVal c As GattCharacteristic) As String
            Dim txt As String = ""
            Dim properties As GattCharacteristicProperties = c.CharacteristicProperties
            If properties.HasFlag(GattCharacteristicProperties.Read) Then
                txt &= "Read/"
            End If
            If properties.HasFlag(GattCharacteristicProperties.Write) Then
                txt &= "Write/"
            End If
            If properties.HasFlag(GattCharacteristicProperties.WriteWithoutResponse) Then
                txt &= "WriteWithoutResponse/"
            End If
            If properties.HasFlag(GattCharacteristicProperties.Indicate) Then
                txt &= "Indicate/"
            End If
            If properties.HasFlag(GattCharacteristicProperties.Notify) Then
                txt &= "Notify/"
            End If
            Return txt.TrimEnd("/".ToCharArray)
        End Function
#End Region

#Region "Callbacks HW OSTC3"
        ''' <summary>
        ''' Assigning a characteristic to a WithEvents field attaches its Handles method, and
        ''' replacing the field detaches the old one. This data field has no handler in this part of
        ''' the class.
        ''' </summary>
        Private WithEvents OSTC_DATA_TX_Character As GattCharacteristic
        Private WithEvents OSTC_CREDITS_TX_Character As GattCharacteristic
        Private Sub OSTC_CREDITS_TX_Character_ValueChanged(ByVal sender As GattCharacteristic, ByVal args As GattValueChangedEventArgs) Handles OSTC_CREDITS_TX_Character.ValueChanged
            ' Only the first byte of each notification is added to the running CreditsRX total. An
            ' empty notification value makes First throw.
            CreditsRX += args.CharacteristicValue.ToArray.First
            RaiseEvent StatusChanged("INFO: CreditsRX received: " & CreditsRX)
        End Sub
#End Region

#Region "Callbacks Shearwater"
        ''' <summary>
        ''' The received bytes are raised unchanged. Any framing or reassembly is left to the
        ''' DataReceived subscribers.
        ''' </summary>
        Private WithEvents Shearwater_Character As GattCharacteristic
        Private Sub Shearwater_Character_ValueChanged(ByVal sender As GattCharacteristic, ByVal args As GattValueChangedEventArgs) Handles Shearwater_Character.ValueChanged
            ' ToArray copies the notification buffer into a managed array. DataCounter then grows
            ' by its length, so it holds the total bytes received across all notifications.
            Dim data() As Byte = args.CharacteristicValue.ToArray
            DataCounter += data.Length
            RaiseEvent DataReceived(data)
        End Sub
#End Region

#Region "Callbacks Scubapro"
        Private WithEvents Scubapro_Write_Character, Scubapro_Read_Character As GattCharacteristic
        ''' <summary>
        ''' Handled exactly like the other read callbacks. Only the read characteristic is wired;
        ''' the write one has no handler.
        ''' </summary>
        Private Sub Scubapro_Read_Character_ValueChanged(ByVal sender As GattCharacteristic, ByVal args As GattValueChangedEventArgs) Handles Scubapro_Read_Character.ValueChanged
            Dim data() As Byte = args.CharacteristicValue.ToArray
            DataCounter += data.Length
            RaiseEvent DataReceived(data)
        End Sub
#End Region

#Region "Callbacks Suunto"
        Private WithEvents Suunto_Write_Character, Suunto_Read_Character As GattCharacteristic
        ''' <summary>
        ''' Counts the bytes, then passes the raw chunk on through DataReceived.
        ''' </summary>
        Private Sub Suunto_Read_Character_ValueChanged(ByVal sender As GattCharacteristic, ByVal args As GattValueChangedEventArgs) Handles Suunto_Read_Character.ValueChanged
            Dim data() As Byte = args.CharacteristicValue.ToArray
            DataCounter += data.Length
            RaiseEvent DataReceived(data)
        End Sub
#End Region

#Region "Callbacks Mares"
        Private WithEvents Mares_Write_Character, Mares_Read_Character As GattCharacteristic
        ''' <summary>
        ''' Same counting and forwarding as the other read handlers, so DataCounter is shared across
        ''' device types.
        ''' </summary>
        Private Sub Mares_Read_Character_ValueChanged(ByVal sender As GattCharacteristic, ByVal args As GattValueChangedEventArgs) Handles Mares_Read_Character.ValueChanged
            Dim data() As Byte = args.CharacteristicValue.ToArray
            DataCounter += data.Length
            RaiseEvent DataReceived(data)
        End Sub
#End Region

#Region "Callbacks Oceanic"
        ''' <summary>
        ''' Declared WithEvents, but no ValueChanged handler for it appears here.
        ''' </summary>
        Private WithEvents Oceanic_Write_Character As GattCharacteristic
#End Region


    End Class

End Namespace
