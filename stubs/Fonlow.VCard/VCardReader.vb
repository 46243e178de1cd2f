' Stand-in for the Fonlow vCard reader (not served): parses the text of one vCard (2.1, 3.0 or 4.0)
' into the name, note, birthday, addresses, e-mails, web addresses and phone numbers.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Fonlow.VCard

    <Flags>
    Public Enum PhoneTypes
        None = 0
        Voice = 1
        Fax = 2
        Cell = 4
        Home = 8
        Work = 16
    End Enum

    Public Class PhoneNumber
        Public Property Number As String = ""
        Public Property PhoneTypes As PhoneTypes
    End Class

    Public Class Address
        Public Property Street As String = ""
        Public Property Locality As String = ""
        Public Property Region As String = ""
        Public Property Postcode As String = ""
        Public Property Country As String = ""
    End Class

    Public Class EmailAddress
        Public Property Address As String = ""
    End Class

    Public Class URL
        Public Property Address As String = ""
    End Class

    Public Class VCard
        Public Property GivenName As String = ""
        Public Property Surname As String = ""
        Public Property Note As String = ""
        Public Property Birthday As Date
        Public ReadOnly Property Addresses As New List(Of Address)
        Public ReadOnly Property Emails As New List(Of EmailAddress)
        Public ReadOnly Property URLs As New List(Of URL)
        Public ReadOnly Property Phones As New List(Of PhoneNumber)
    End Class

    Public NotInheritable Class VCardReader

        Public Shared Function ParseText(Text As String) As VCard
            Dim Card As New VCard
            ' Folded lines go on with a space or a tab at the start of the next line.
            Dim Unfolded As String = Regex.Replace(Text, "\r?\n[ \t]", "")
            For Each Line As String In Regex.Split(Unfolded, "\r?\n")
                Dim Colon As Integer = Line.IndexOf(":"c)
                If Colon < 1 Then Continue For
                Dim Head() As String = Line.Substring(0, Colon).Split(";"c)
                Dim Name As String = Head(0).ToUpperInvariant
                If Name.Contains(".") Then Name = Name.Substring(Name.LastIndexOf("."c) + 1)
                Dim Value As String = Line.Substring(Colon + 1)
                Dim Parts() As String = SplitValue(Value)
                Select Case Name
                    Case "N"
                        Card.Surname = Part(Parts, 0)
                        Card.GivenName = Part(Parts, 1)
                    Case "NOTE"
                        Card.Note = Unescape(Value)
                    Case "BDAY"
                        Dim Birthday As Date
                        If Date.TryParseExact(Value.Trim, {"yyyy-MM-dd", "yyyyMMdd", "yyyy-MM-ddTHH:mm:ssZ"}, CultureInfo.InvariantCulture, DateTimeStyles.None, Birthday) Then Card.Birthday = Birthday
                    Case "ADR"
                        Card.Addresses.Add(New Address With {.Street = Part(Parts, 2), .Locality = Part(Parts, 3), .Region = Part(Parts, 4), .Postcode = Part(Parts, 5), .Country = Part(Parts, 6)})
                    Case "EMAIL"
                        Card.Emails.Add(New EmailAddress With {.Address = Unescape(Value)})
                    Case "URL"
                        Card.URLs.Add(New URL With {.Address = Value.Trim})
                    Case "TEL"
                        Card.Phones.Add(New PhoneNumber With {.Number = Unescape(Value).Replace("tel:", ""), .PhoneTypes = GetPhoneTypes(Head)})
                End Select
            Next
            Return Card
        End Function

        ''' <summary>The types of TEL;TYPE=CELL,VOICE, TEL;TYPE=cell;TYPE=voice and TEL;CELL;VOICE alike.</summary>
        Private Shared Function GetPhoneTypes(Head() As String) As PhoneTypes
            Dim Types As PhoneTypes = PhoneTypes.None
            For i As Integer = 1 To Head.Length - 1
                Dim Param As String = Head(i).Trim(""""c)
                If Param.ToUpperInvariant.StartsWith("TYPE=") Then Param = Param.Substring(5)
                For Each T As String In Param.Trim(""""c).Split(","c)
                    Dim Found As PhoneTypes
                    If [Enum].TryParse(T.Trim, True, Found) Then Types = Types Or Found
                Next
            Next
            Return Types
        End Function

        ''' <summary>The parts between unescaped semicolons, each unescaped.</summary>
        Private Shared Function SplitValue(Value As String) As String()
            Return Regex.Split(Value, "(?<!\\);").Select(Function(s) Unescape(s)).ToArray
        End Function

        Private Shared Function Part(Parts() As String, Index As Integer) As String
            Return If(Index < Parts.Length, Parts(Index), "")
        End Function

        Private Shared Function Unescape(Value As String) As String
            Return Regex.Replace(Value, "\\([nN,;\\])", Function(m) If(m.Groups(1).Value.ToUpperInvariant = "N", vbCrLf, m.Groups(1).Value))
        End Function
    End Class

End Namespace
