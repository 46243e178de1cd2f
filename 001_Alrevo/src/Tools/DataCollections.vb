' Country data is parsed from an XML resource into CountryItem objects held in a VB Collection
' keyed by country code. GetCountryName rebuilds that collection on every call, then looks the
' code up. Time zones come from the system list instead.
Namespace Alrevo.Tools

    Public Class DataCollections

        Public Class CountryItem
            Private m_CountryName As String
            Private m_CountryCode2 As String

            Public Property CountryName As String
                Get
                    Return m_CountryName
                End Get
                Set(value As String)
                    m_CountryName = value
                End Set
            End Property

            Public Property CountryCode2 As String
                Get
                    Return m_CountryCode2
                End Get
                Set(value As String)
                    m_CountryCode2 = value
                End Set
            End Property

            ''' <summary>
            ''' For example, name "France" with code "FR" gives "France (FR)".
            ''' </summary>
            Public Overrides Function ToString() As String
                Return m_CountryName & " (" & m_CountryCode2 & ")"
            End Function

        End Class


        Public Shared Function GetCountryCollection() As Microsoft.VisualBasic.Collection
            Dim col As Microsoft.VisualBasic.Collection = New Microsoft.VisualBasic.Collection
            Dim doc As System.Xml.XmlDocument = New System.Xml.XmlDocument
            Dim X As System.Xml.XmlNode
            Dim Xs As System.Xml.XmlNodeList

            Dim Str As System.IO.Stream = SystemTools.GetResourceStream("OpenCountryCodes.xml")
            ' Clearing the resolver stops Load from fetching any external DTD or entity the XML
            ' references.
            doc.XmlResolver = Nothing
            doc.Load(Str)
            Str.Close()
            Str.Dispose()

            ' Only country elements directly under a root element named countries are read.
            Xs = doc.SelectNodes("countries/country")
            col.Clear()
            For Each X In Xs
                Dim ci As CountryItem = New CountryItem
                ' A country element missing either attribute makes the InnerText access throw.
                ci.CountryName = X.Attributes("name").InnerText
                ci.CountryCode2 = X.Attributes("code").InnerText
                ' Keys must be unique, so a repeated code makes Add throw and the whole load
                ' fails.
                col.Add(ci, ci.CountryCode2)
            Next

            Return col
        End Function

        Public Shared Function GetCountryName(CountryCode As String) As String
            If IsNothing(CountryCode) Then Return ""
            If CountryCode = "" Then Return ""

            Dim col As Microsoft.VisualBasic.Collection = GetCountryCollection()
            Dim ci As CountryItem = Nothing
            ' Item throws on an absent key, hence the Contains check; keys compare
            ' case-insensitively, so "fr" matches "FR".
            If col.Contains(CountryCode) Then ci = DirectCast(col.Item(CountryCode), CountryItem)

            If Not IsNothing(ci) Then
                Return ci.CountryName
            Else
                Return ""
            End If
        End Function

        Public Shared Function GetTimeZoneCollection() As System.Collections.ObjectModel.ReadOnlyCollection(Of System.TimeZoneInfo)
            Return System.TimeZoneInfo.GetSystemTimeZones
        End Function

    End Class

End Namespace
