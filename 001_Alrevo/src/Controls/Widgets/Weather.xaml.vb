' Shows a weather widget that fetches current conditions from OpenWeatherMap, either for a stored
' logbook place's coordinates or for a city and country code, and displays the location,
' temperature and a weather icon. The constructor loads this widget's settings from an XML file
' named after its ID, then Refresh shows the cached values and starts a background download when
' the cache is older than the refresh rate or marked unavailable. The worker downloads the XML
' reply, and ParseXML writes the parsed values into the shared WidgetSettings object; the
' completion handler then redraws through ShowResults. A settings popup picks the location, and OK
' saves the settings and forces a new fetch.
Imports System.ComponentModel
Imports System.Net
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Xml

Imports Alrevo.Calculations
Imports Alrevo.Converter
Imports Alrevo.Tools
Namespace Alrevo.Controls.Widgets
Public Class Weather
    Implements IWidget

    ''' <summary>
    ''' Holds both the user's location choice and the last fetched weather, and is persisted as
    ''' "Weather&lt;ID&gt;.xml", so cached values can be shown at startup before any download
    ''' finishes.
    ''' </summary>
    Public Class WeatherSettings
        ''' <summary>
        ''' Set True only by a complete parse, and set False by a failed parse or a location change;
        ''' False shows the no-data text and forces the next Refresh to fetch.
        ''' </summary>
        Public Property DataAvailable As Boolean
        Public Enum eSearchMode
            ByCity
            ByCoordinates
        End Enum
        ''' <summary>
        ''' With this default and Lat and Lon both 0, Refresh exits without fetching until a place
        ''' is chosen.
        ''' </summary>
        Public Property SearchMode As eSearchMode = eSearchMode.ByCoordinates
        Public Property Lat As Double
        Public Property Lon As Double
        Public Property PlaceID As Integer
        Public Property Place As String
        Public Property City As String
        Public Property CountryCode As String = ""

        Public Property LocationID As String = ""
        ''' <summary>
        ''' Stored in Celsius after conversion in ParseXML; Fahrenheit is applied only when
        ''' displaying.
        ''' </summary>
        Public Property AirTemp As Double
        Public Property WaterTemp As Double
        Public Property Weather As String = ""
        Public Property Windspeed As Double
        Public Property WindDirection As String = ""
        Public Property LastUpdate As DateTime
        Public Property LastRefresh As DateTime
        ''' <summary>
        ''' Measured in hours; a stored 0 becomes 1 in the constructor.
        ''' </summary>
        Public Property RefreshRate As Integer
    End Class


    Public Event RemoveWidget(sender As Object) Implements IWidget.RemoveWidget

    Private WithEvents WebC As New WebClient()
    ''' <summary>
    ''' Runs the download off the UI thread; while it is busy, RunWorkerAsync throws, and Refresh's
    ''' empty Catch discards that.
    ''' </summary>
    Private WithEvents BWorker As New BackgroundWorker

    Const APIKey As String = "YOUR_OPENWEATHERMAP_API_KEY"

    Private RefreshRate As TimeSpan

    Private WidgetID As Integer

    Public Shared Property MaxCount As Integer = 3

    Public Property WidgetSettings As WeatherSettings

    ''' <summary>
    ''' Settings must be loaded before Refresh, because Refresh and ShowResults read every field
    ''' from WidgetSettings.
    ''' </summary>
    Public Sub New(ID As Integer)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        WebC.Encoding = Encoding.UTF8
        WebC.Proxy = Alrevo.Tools.Web.GetProxy

        WidgetID = ID

        WidgetSettings = New WeatherSettings
        Settings.LoadConfigFile(WidgetSettings, GetType(WeatherSettings), "Weather" & WidgetID.ToString & ".xml")
        If WidgetSettings.RefreshRate = 0 Then WidgetSettings.RefreshRate = 1
        ' Builds a TimeSpan of whole hours, for example a RefreshRate of 3 gives 3 hours, or
        ' 108,000,000,000 ticks.
        RefreshRate = New TimeSpan(WidgetSettings.RefreshRate, 0, 0)

        Refresh()

        optPlace.Content = lngDLL.LoadText(18014)
        optCity.Content = lngDLL.LoadText(18504) & "/" & lngDLL.LoadText(4533)
        btnOK.Content = lngDLL.LoadText(7065)

    End Sub

    Public Sub Refresh() Implements IWidget.Refresh
        Try
            ' Shows the cached values first, so the widget is filled even when no fetch follows.
            ShowResults()

            ' Example: with LastRefresh at 10:00, a 1-hour rate and the time now 11:30, 1.5 hours
            ' exceeds 1 hour and a fetch starts; DataAvailable False fetches regardless of age.
            If Now.Subtract(WidgetSettings.LastRefresh).Ticks > RefreshRate.Ticks OrElse Not WidgetSettings.DataAvailable Then

                Dim URL As String

                Select Case WidgetSettings.SearchMode
                    Case WeatherSettings.eSearchMode.ByCoordinates
                        ' Lat and Lon both 0 count as no place chosen.
                        If WidgetSettings.Lat = 0 AndAlso WidgetSettings.Lon = 0 Then Exit Sub
                        ' mode=xml makes the service answer in XML, which is the format ParseXML
                        ' reads.
                        URL = String.Format("http://api.openweathermap.org/data/2.5/weather?lat={0}&lon={1}&mode=xml&APPID={2}", Format.CommaToPeriod(WidgetSettings.Lat), Format.CommaToPeriod(WidgetSettings.Lon), APIKey)
                    Case Else
                        If WidgetSettings.City = "" OrElse WidgetSettings.CountryCode = "" Then Exit Sub
                        URL = String.Format("http://api.openweathermap.org/data/2.5/weather?q={0},{1}&mode=xml&APPID={2}", WidgetSettings.City, WidgetSettings.CountryCode, APIKey)
                End Select

                ProgRing.Visibility = Windows.Visibility.Visible
                ' The progress ring shown here is hidden in BWorker_RunWorkerCompleted.
                BWorker.RunWorkerAsync(New Uri(URL))
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub SaveSettings() Implements IWidget.SaveSettings
        Settings.SaveConfigFile(WidgetSettings, GetType(WeatherSettings), "Weather" & WidgetID.ToString & ".xml")
    End Sub

    ''' <summary>
    ''' Reads the elements under the root "current". A missing element throws and lands in the
    ''' Catch, so fields assigned before the failure keep their new values while DataAvailable
    ''' becomes False. LastRefresh moves only on success, so a failure is retried on the next
    ''' Refresh.
    ''' </summary>
    Private Sub ParseXML(Result As String)
        Try
            ' Without a resolver, LoadXml does not fetch external resources referenced by the
            ' document.
            Dim Doc As New XmlDocument() With {.XmlResolver = Nothing}
            Dim Node As XmlNode
            Dim Temperature As Double

            Doc.LoadXml(Result)

            ' Ort_ID auslesen
            Node = Doc.SelectSingleNode("current/city")
            WidgetSettings.LocationID = XML.GetXMLValue(Node.Attributes("id"), XML.NodeType.TypeString)

            Node = Doc.SelectSingleNode("current/temperature")

            ' The service's temperature is converted from Kelvin before storing.
            Temperature = Units.KelvinToCelsius(XML.GetXMLValue(Node.Attributes("value"), XML.NodeType.TypeDouble))
            WidgetSettings.AirTemp = Temperature

            Node = Doc.SelectSingleNode("current/wind")
            WidgetSettings.Windspeed = XML.GetXMLValue(Node.SelectSingleNode("speed").Attributes("value"), XML.NodeType.TypeDouble)
            WidgetSettings.WindDirection = XML.GetXMLValue(Node.SelectSingleNode("direction").Attributes("code"), XML.NodeType.TypeString)

            Node = Doc.SelectSingleNode("current/weather")
            ' Lowercased so it matches the codes in ShowResults' Select Case.
            WidgetSettings.Weather = XML.GetXMLValue(Node.Attributes("icon"), XML.NodeType.TypeString).ToString.ToLower


            Node = Doc.SelectSingleNode("current/lastupdate")
            ' LastUpdate is the service's own timestamp; LastRefresh below is the local clock that
            ' drives the refresh check.
            WidgetSettings.LastUpdate = XML.GetXMLValue(Node.Attributes("value"), XML.NodeType.TypeDate)

            WidgetSettings.DataAvailable = True
            WidgetSettings.LastRefresh = DateTime.Now

        Catch ex As Exception
            WidgetSettings.DataAvailable = False
        End Try
    End Sub

    ''' <summary>
    ''' Called from Refresh and from RunWorkerCompleted, both on the UI thread.
    ''' </summary>
    Private Sub ShowResults()
        If WidgetSettings.SearchMode = WeatherSettings.eSearchMode.ByCoordinates Then
            lblLocation.Text = WidgetSettings.Place
        Else
            lblLocation.Text = WidgetSettings.City
        End If

        If UnitFahrenh Then
            ' Zero decimals, with spaces removed so the number and the unit symbol sit together.
            lblTemperature.Text = Format.ToNumericString(Units.ToFahrenheit(WidgetSettings.AirTemp), 0, "", Units.GetTemperatureString(UnitFahrenh)).Replace(" ", "")
        Else
            lblTemperature.Text = Format.ToNumericString(WidgetSettings.AirTemp, 0, "", Units.GetTemperatureString(UnitFahrenh)).Replace(" ", "")
        End If
        lblNoData.Text = lngDLL.LoadText(18018, True)

        ' Every icon is hidden first, so an earlier code's image does not linger; a code matching
        ' no Case leaves all of them hidden.
        imgSun.Visibility = Visibility.Collapsed
        imgMoon.Visibility = Visibility.Collapsed
        imgOvercast.Visibility = Visibility.Collapsed
        imgCloudy.Visibility = Visibility.Collapsed
        imgDizzle.Visibility = Visibility.Collapsed
        imgRain.Visibility = Visibility.Collapsed
        imgThunder.Visibility = Visibility.Collapsed
        imgSnow.Visibility = Visibility.Collapsed

        ' The two-digit prefix picks the picture and the trailing d or n picks sun or moon; 02
        ' overlays the overcast image, and 03, 04 and 50 share the cloudy image.
        Select Case WidgetSettings.Weather
            Case "01d"
                imgSun.Visibility = Visibility.Visible
            Case "01n"
                imgMoon.Visibility = Visibility.Visible
            Case "02d"
                imgSun.Visibility = Visibility.Visible
                imgOvercast.Visibility = Visibility.Visible
            Case "02n"
                imgMoon.Visibility = Visibility.Visible
                imgOvercast.Visibility = Visibility.Visible
            Case "03d", "03n", "04d", "04n", "50d", "50n"
                imgCloudy.Visibility = Visibility.Visible
            Case "09d", "09n"
                imgDizzle.Visibility = Visibility.Visible
            Case "10d", "10n"
                imgRain.Visibility = Visibility.Visible
            Case "11d", "11n"
                imgThunder.Visibility = Visibility.Visible
            Case "13d", "13n"
                imgSnow.Visibility = Visibility.Visible
        End Select

        ' Without data, the location and temperature are hidden and only the no-data text remains.
        If Not WidgetSettings.DataAvailable Then
            lblNoData.Visibility = Visibility.Visible

            lblLocation.Visibility = Visibility.Collapsed
            stkTemperature.Visibility = Visibility.Collapsed
        Else
            lblNoData.Visibility = Visibility.Collapsed
            lblLocation.Visibility = Visibility.Visible
            stkTemperature.Visibility = Visibility.Visible
        End If

    End Sub

    ''' <summary>
    ''' Fills cmbPlace with places that have coordinates, sorted by name, and reselects the one
    ''' matching the stored PlaceID; Lat and Lon stay strings until btnOK_Click converts them.
    ''' </summary>
    Private Sub LoadDiveSites()
        LogDB.LoadData("SELECT ID, Place, Lat, Lon FROM Place WHERE Lat <> '' and Lon <> '' ORDER BY Place", "Place")

        cmbPlace.Items.Clear()

        For Each Row As DataRow In LogDB.DBTable.Rows
            Dim NewSite As New Logbook.Place
            NewSite.ID = CInt(Row("ID"))
            NewSite.LocationName = Format.ToNormalString(Row("Place"))
            NewSite.Lat = Format.ToNormalString(Row("Lat"))
            NewSite.Lon = Format.ToNormalString(Row("Lon"))

            cmbPlace.Items.Add(NewSite)

            If NewSite.ID = WidgetSettings.PlaceID Then
                cmbPlace.SelectedItem = NewSite
            End If
        Next
    End Sub

    Private Sub BWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork
        Try
            ' e.Argument is the Uri passed to RunWorkerAsync; a download failure is swallowed and
            ' leaves WidgetSettings unchanged.
            Dim Resb As String = WebC.DownloadString(e.Argument)
            ParseXML(Resb)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
        ' Runs after DoWork whether it succeeded or not, redrawing from whatever WidgetSettings
        ' now holds.
        ShowResults()
        ProgRing.Visibility = Visibility.Collapsed
    End Sub

    Private Sub WebC_DownloadStringCompleted(sender As Object, e As System.Net.DownloadStringCompletedEventArgs) Handles WebC.DownloadStringCompleted
        Try
            ' Parses only a finished download that has no error and a result.
            If Not e.Cancelled AndAlso e.Error Is Nothing AndAlso e.Result IsNot Nothing Then
                ParseXML(e.Result)
            End If
        Catch ex As Exception
        End Try
        ProgRing.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' The settings and close buttons appear only while the pointer is over the widget.
    ''' </summary>
    Private Sub Weather_MouseEnter(sender As Object, e As Windows.Input.MouseEventArgs) Handles Me.MouseEnter
        stkButtons.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub Weather_MouseLeave(sender As Object, e As Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        stkButtons.Visibility = Windows.Visibility.Collapsed
    End Sub


    ''' <summary>
    ''' Preselects the popup's controls from the current settings before opening it under the
    ''' widget.
    ''' </summary>
    Private Sub btnSettings_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnSettings.Click

        If WidgetSettings.SearchMode = WeatherSettings.eSearchMode.ByCity Then
            optCity.IsChecked = True
        Else
            optPlace.IsChecked = True
        End If

        LoadDiveSites()

        Dim CountryList = Tools.DataCollections.GetCountryCollection

        cmbCountry.ItemsSource = CountryList

        ' Preselects the stored country only when CountryCode is in the list, so an empty code
        ' leaves the box unselected.
        If CountryList.Contains(WidgetSettings.CountryCode) Then
            cmbCountry.SelectedItem = CountryList(WidgetSettings.CountryCode)
        End If

        txtCity.Text = WidgetSettings.City

        popSettings.PlacementTarget = Me
        popSettings.Placement = Windows.Controls.Primitives.PlacementMode.Bottom
        popSettings.IsOpen = True
    End Sub

    Private Sub optPlace_Checked(sender As Object, e As Windows.RoutedEventArgs) Handles optPlace.Checked
        cmbPlace.IsEnabled = True
        cmbCountry.IsEnabled = False
        txtCity.IsEnabled = False
    End Sub

    Private Sub optCity_Checked(sender As Object, e As Windows.RoutedEventArgs) Handles optCity.Checked
        cmbPlace.IsEnabled = False
        cmbCountry.IsEnabled = True
        txtCity.IsEnabled = True
    End Sub

    Private Sub btnOK_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnOK.Click
        ' Each branch clears the other mode's fields, so Refresh builds its URL from a single
        ' source; with nothing selected, the Exit Sub keeps the popup open and changes nothing.
        If optCity.IsChecked Then
            If cmbCountry.SelectedItem Is Nothing Then Exit Sub
            WidgetSettings.SearchMode = WeatherSettings.eSearchMode.ByCity
            WidgetSettings.City = txtCity.Text
            WidgetSettings.CountryCode = DirectCast(cmbCountry.SelectedItem, Tools.DataCollections.CountryItem).CountryCode2
            WidgetSettings.PlaceID = -1
            WidgetSettings.Place = ""
            WidgetSettings.Lat = 0
            WidgetSettings.Lon = 0
        Else
            If cmbPlace.SelectedItem Is Nothing Then Exit Sub
            WidgetSettings.SearchMode = WeatherSettings.eSearchMode.ByCoordinates
            WidgetSettings.City = ""
            WidgetSettings.CountryCode = ""

            WidgetSettings.PlaceID = DirectCast(cmbPlace.SelectedItem, Logbook.Place).ID
            WidgetSettings.Place = DirectCast(cmbPlace.SelectedItem, Logbook.Place).LocationName
            ' Geo.WG84ToDouble turns the place's stored coordinate strings into the doubles used
            ' in the query URL.
            WidgetSettings.Lat = Geo.WG84ToDouble(DirectCast(cmbPlace.SelectedItem, Logbook.Place).Lat)
            WidgetSettings.Lon = Geo.WG84ToDouble(DirectCast(cmbPlace.SelectedItem, Logbook.Place).Lon)
        End If
        popSettings.IsOpen = False
        ' Clearing DataAvailable makes Refresh fetch at once, ignoring LastRefresh, and shows the
        ' no-data text until the new data arrives.
        WidgetSettings.DataAvailable = False
        SaveSettings()
        Refresh()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnClose.Click
        ' The widget only raises the event; the handler that receives it does the removal.
        RaiseEvent RemoveWidget(Me)
    End Sub



End Class
End Namespace
