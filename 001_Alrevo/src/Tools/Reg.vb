Imports System.Xml
Imports Alrevo.Converter.XML

Namespace Alrevo.Tools
Public Class Reg
  ''' <summary>
  ''' Compared in CheckRegistration with the "InstallGuid" value stored under the "Start" settings
  ''' section, to decide whether the RegGuid marker must also be present.
  ''' </summary>
  Private Shared InstallGuid As String = "080daff2-2732-4b84-9be9-acae94b4099c"
  ''' <summary>
  ''' Written to settings by SetRegistration and expected back by CheckRegistration whenever the
  ''' install marker matches.
  ''' </summary>
  Private Shared RegGuid As String = "96aa2b4e-885b-4437-9a75-7ec82176c133"
  ''' <summary>
  ''' Sent as the auth query parameter of the request built in UpdateFrom50.
  ''' </summary>
  Private Shared ApiKey As String = "YOUR_API_KEY"

  ''' <summary>
  ''' Derives the expected 5.0 code from a name. Each character code gets 9 added. Characters at
  ''' index 0 through 18 also get c \ 3 added, are raised to the fifth power, are multiplied by
  ''' Maxi, and get 5 ^ Maxi + 3 added. Later characters contribute only their offset code. The
  ''' decimal text of the sum is then split after three characters. An empty name returns "".
  ''' </summary>
  Public Shared Function CheckCode50(Regname As String) As String
    If Regname = "" Then Return ""

    Dim RegValue() As Double
    ReDim RegValue(Regname.Length - 1)
    For c As Integer = 0 To Regname.Length - 1
      RegValue(c) = Asc(Regname.Substring(c, 1)) + 9
    Next

    Dim Maxi As Integer
    ' Maxi is the name length, capped at 18, so longer names all use the same multiplier and
    ' constant.
    If Regname.Length <= 18 Then
      Maxi = Regname.Length
    Else
      Maxi = 18
    End If

    Dim Sum As Double = 0
    For c As Integer = 0 To Regname.Length - 1
      If c <= 18 Then
        RegValue(c) = RegValue(c) + c \ 3
        RegValue(c) = RegValue(c) ^ 5
        RegValue(c) = (RegValue(c) * Maxi) + ((5 ^ Maxi) + 3)
        Sum = Sum + RegValue(c)
      Else
        Sum = Sum + RegValue(c)
        Continue For
      End If
    Next

    Dim Code1, Code2 As String
    ' The first three characters of the sum's text form the middle group and the remainder forms
    ' the last group.
    Code1 = Sum.ToString.Substring(0, 3)
    Code2 = Sum.ToString.Substring(3)

    Return "DL5.0-" + Code1 + "-" + Code2
  End Function

  ''' <summary>
  ''' The check is an exact string comparison against the generated code, so case, spacing and
  ''' prefix must match. An empty name is always rejected.
  ''' </summary>
  Public Shared Function CheckCode50(Regname As String, Regcode As String) As Boolean
    If Regname = "" Then Return False

    If Regcode = CheckCode50(Regname) Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Follows the same scheme as CheckCode50 with offset 4, index step c \ 4, constant 5 ^ Maxi + 4
  ''' and prefix DL6.0. For the name "A": 65 + 4 = 69, and 69 ^ 5 = 1564031349. With Maxi = 1 this
  ''' gives 1564031349 + 5 + 4 = 1564031358, which yields "DL6.0-156-4031358".
  ''' </summary>
  Public Shared Function CheckCode60(Regname As String) As String
    If Regname = "" Then Return ""

    Dim RegValue() As Double
    ReDim RegValue(Regname.Length - 1)
    For c As Integer = 0 To Regname.Length - 1
      RegValue(c) = Asc(Regname.Substring(c, 1)) + 4
    Next

    Dim Maxi As Integer
    If Regname.Length <= 18 Then
      Maxi = Regname.Length
    Else
      Maxi = 18
    End If

    Dim Sum As Double = 0
    For c As Integer = 0 To Regname.Length - 1
      If c <= 18 Then
        RegValue(c) = RegValue(c) + c \ 4
        RegValue(c) = RegValue(c) ^ 5
        RegValue(c) = (RegValue(c) * Maxi) + ((5 ^ Maxi) + 4)
        Sum = Sum + RegValue(c)
      Else
        Sum = Sum + RegValue(c)
        Continue For
      End If
    Next

    Dim Code1, Code2 As String
    Code1 = Sum.ToString.Substring(0, 3)
    Code2 = Sum.ToString.Substring(3)

    Return "DL6.0-" + Code1 + "-" + Code2
  End Function

  Public Shared Function CheckCode60(Regname As String, Regcode As String) As Boolean
    If Regname = "" Then Return False

    If Regcode = CheckCode60(Regname) Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Reads the stored name from the "Start" section, returning "" when it is absent. GetRegCode
  ''' reads the stored code in the same way.
  ''' </summary>
  Public Shared Function GetRegName() As String
    Return Settings.GetString("Start", "Name", "")
  End Function

  Public Shared Function GetRegCode() As String
    Return Settings.GetString("Start", "Code", "")
  End Function

  ''' <summary>
  ''' These return localized placeholder texts from the language resource, not stored values.
  ''' </summary>
  Public Shared Function GetUnregisteredName() As String
    Return Common.lngDLL.LoadText(6002)
  End Function

  Public Shared Function GetUnregisteredCode() As String
    Return Common.lngDLL.LoadText(6003)
  End Function

  Public Shared Sub SetRegName(Regname As String)
    Settings.SaveString("Start", "Name", Regname)
  End Sub

  Public Shared Sub SetRegCode(Regcode As String)
    Settings.SaveString("Start", "Code", Regcode)
  End Sub

  ''' <summary>
  ''' Both inputs are trimmed before validation, and only the 6.0 scheme is accepted. Nothing is
  ''' written on a mismatch. On success the name, code and RegGuid are saved, and the result comes
  ''' from a full CheckRegistration, so the blacklist still applies.
  ''' </summary>
  Public Shared Function SetRegistration(Regname As String, Regcode As String) As Boolean
    Regname = Regname.Trim
    Regcode = Regcode.Trim
    If CheckCode60(Regname, Regcode) Then
      Settings.SaveString("Start", "Name", Regname)
      Settings.SaveString("Start", "Code", Regcode)
      Settings.SaveString("Start", "RegGuid", RegGuid)
      Return CheckRegistration()
    End If
    Return False
  End Function

  Public Shared Function CheckRegistration() As Boolean
    ' On an installation carrying this InstallGuid, a missing or different RegGuid clears the
    ' stored code, so the check below fails. Installations without that marker skip this step.
    If Settings.GetString("Start", "InstallGuid", "") = InstallGuid Then
      If Settings.GetString("Start", "RegGuid", "") <> RegGuid Then
        SetRegCode("")
      End If
    End If

    ' A blacklisted code is erased from settings rather than just rejected, so later reads see "".
    If IsBlacklisted(GetRegCode()) Then
      SetRegCode("")
    End If

    ' Only a valid 6.0 code counts. The outcome is also cached in Common.IsRegistered for other
    ' callers.
    Common.IsRegistered = CheckCode60(GetRegName(), GetRegCode())
    Return Common.IsRegistered
  End Function

  ''' <summary>
  ''' Uses exact, case-sensitive matching against a list that is rebuilt on every call.
  ''' </summary>
  Public Shared Function IsBlacklisted(Regcode As String) As Boolean
    Dim Codes As New List(Of String)
    Codes.Add("DL6.0-132-4087203080")
    Codes.Add("DL6.0-212-6249335572")
    Codes.Add("DL6.0-658-5365241952")
    Codes.Add("DL6.0-249-8028262600")
    Codes.Add("DL6.0-316-9785987915")
    Codes.Add("DL6.0-105-5400677970")
    Codes.Add("DL6.0-200-3442316296")
    Codes.Add("DL6.0-678-4594579312")
    Codes.Add("DL6.0-121-5008270136")
    Codes.Add("DL6.0-175-4012209796")
    Codes.Add("DL6.0-735-21305091198")
    Codes.Add("DL6.0-131-9169666958")
    Codes.Add("DL6.0-217-4486708544")
    Codes.Add("DL6.0-419-7720804360")
    Codes.Add("DL6.0-114-4605871359")
    Codes.Add("DL6.0-356-7171316710")
    Codes.Add("DL6.0-337-97929253788")

    If Codes.Contains(Regcode) Then
      Return True
    End If

    Return False
  End Function

  ''' <summary>
  ''' Queries the registration service with a 5.0 code and maps the XML reply into an UpdateResult.
  ''' The language parameter is DE only for German and EN otherwise. The email is URL-escaped and
  ''' sent only when non-empty.
  ''' </summary>
  Public Shared Function UpdateFrom50(Code50 As String, Optional Email As String = "") As Alrevo.Tools.Reg.UpdateResult
    Dim Result As New UpdateResult
    Dim XMLatt As New XmlDocument
    Dim Client As New Net.WebClient

    Try

      Dim URL As String
      Dim xNode As XmlNode, xNodes As XmlNodeList
      Dim Lang As String

      If Common.lngDLL.SelectedLanguage = Alrevo.Language.eLanguages.German Then
        Lang = "DE"
      Else
        Lang = "EN"
      End If

      If Email <> "" Then
        URL = String.Format("https://www.registration.example/api/update60.php?auth={0}&code={1}&lang={2}&email={3}", ApiKey, Code50, Lang, Uri.EscapeDataString(Email))
      Else
        URL = String.Format("https://www.registration.example/api/update60.php?auth={0}&code={1}&lang={2}", ApiKey, Code50, Lang)
      End If

      Client.Encoding = System.Text.Encoding.UTF8
      Client.Proxy = Web.GetProxy
      ' The URL variable is reused to hold the downloaded response body.
      URL = Client.DownloadString(URL)

      ' Clearing the resolver keeps LoadXml from fetching external DTDs or entities.
      XMLatt.XmlResolver = Nothing
      XMLatt.LoadXml(URL)

      ' If the reply has no root Update element, xNode is Nothing, and the next line throws into
      ' the Catch below.
      xNode = XMLatt.SelectSingleNode("Update")

      Result.Status = GetXMLValue(xNode.SelectSingleNode("Status"), NodeType.TypeInteger)
      Result.Message = GetXMLValue(xNode.SelectSingleNode("Message"), NodeType.TypeString)
      Result.ProductID = GetXMLValue(xNode.SelectSingleNode("ProductID"), NodeType.TypeInteger)
      Result.Special = Converter.Format.ToBoolean(GetXMLValue(xNode.SelectSingleNode("Special"), NodeType.TypeString))
      Result.Orderdate = CType(GetXMLValue(xNode.SelectSingleNode("Orderdate"), NodeType.TypeDate), Date)
      Result.Days = GetXMLValue(xNode.SelectSingleNode("Days"), NodeType.TypeInteger)
      Result.Price = GetXMLValue(xNode.SelectSingleNode("Price"), NodeType.TypeDouble)
      Result.Regname = GetXMLValue(xNode.SelectSingleNode("Regname"), NodeType.TypeString)
      Result.Code50 = GetXMLValue(xNode.SelectSingleNode("Code50"), NodeType.TypeString)
      Result.Code60 = GetXMLValue(xNode.SelectSingleNode("Code60"), NodeType.TypeString)
      Result.Description = GetXMLValue(xNode.SelectSingleNode("Description"), NodeType.TypeString)
      Result.PayPal = Converter.Format.ToBoolean(GetXMLValue(xNode.SelectSingleNode("PayPal"), NodeType.TypeString))
      Result.PayPalUrl = GetXMLValue(xNode.SelectSingleNode("PayPalUrl"), NodeType.TypeString)
      Result.ShareIt = Converter.Format.ToBoolean(GetXMLValue(xNode.SelectSingleNode("ShareIt"), NodeType.TypeString))
      Result.ShareItUrl = GetXMLValue(xNode.SelectSingleNode("ShareItUrl"), NodeType.TypeString)

      ' xNode is reused as the loop variable, and each Email element's text is appended in
      ' document order.
      xNodes = xNode.SelectNodes("Emails/Email")
      For Each xNode In xNodes
        Result.Emails.Add(xNode.InnerText)
      Next

      ' These replacements apply to every occurrence in the message, for example "ueber" becomes
      ' "über".
      Result.Message = Result.Message.Replace("ae", "ä")
      Result.Message = Result.Message.Replace("oe", "ö")
      Result.Message = Result.Message.Replace("ue", "ü")

    Catch ex As Exception
      ' Any failure, whether network, parsing or a missing node, returns Status 0 with the
      ' exception text, echoes the submitted code and leaves Code60 empty. All other fields keep
      ' their defaults.
      Result.Status = 0
      Result.Message = ex.Message
      Result.Code50 = Code50
      Result.Code60 = ""
    End Try

    Return Result
  End Function


  ''' <summary>
  ''' Plain data holder. Emails starts as an empty list so UpdateFrom50 can append to it directly.
  ''' </summary>
  Public Class UpdateResult
    Public Property Status As Integer
    Public Property Message As String
    Public Property Emails As New List(Of String)
    Public Property ProductID As Integer
    Public Property Special As Boolean
    Public Property Orderdate As Date
    Public Property Days As Integer
    Public Property Price As Double
    Public Property Regname As String
    Public Property Code50 As String
    Public Property Code60 As String
    Public Property Description As String
    Public Property PayPal As Boolean
    Public Property PayPalUrl As String
    Public Property ShareIt As Boolean
    Public Property ShareItUrl As String
  End Class
End Class
End Namespace
