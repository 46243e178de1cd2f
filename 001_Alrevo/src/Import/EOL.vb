' Wraps the Encyclopedia of Life web API so the app can search, load a page with its images and
' texts, and load one taxonomy entry without blocking the UI. Search, LoadPage and LoadTaxon each
' build a request URL and hand it to one BackgroundWorker. If the worker is busy, they ask it to
' cancel and park the request for a 100 ms timer to start later. DoWork downloads and deserializes
' the JSON into the nested result classes. RunWorkerCompleted turns the outcome into one of the
' public events. Two shared helpers turn Creative Commons license URLs into short labels and back.
Imports System.ComponentModel
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports Alrevo.Tools

Namespace Alrevo.Import
Public Class EOL

    ''' <summary>
    ''' Raised from RunWorkerCompleted on the thread that started the worker; handlers get the
    ''' deserialized object as it came from the JSON.
    ''' </summary>
    Public Event SearchComplete(ByVal Result As EOLSearch)
    Public Event PageComplete(ByVal Result As EOLPage)
    Public Event ImagePageComplete(ByVal Result As EOLPage)
    Public Event TaxonComplete(ByVal Result As EOLTaxon)
    Public Event SearchCanceled()
    ''' <summary>
    ''' Carries either the exception message captured in DoWork or an "Unkown Error" text naming the
    ''' command when no result object came back.
    ''' </summary>
    Public Event DownloadError(ByVal ErrorMessage As String)

    Private m_APIUrl As String, m_WebsiteName As String, m_Website As String
    ''' <summary>
    ''' Command names the job the worker is running now and is read by both DoWork and
    ''' RunWorkerCompleted; BusyCommand holds the job waiting for the worker to free up.
    ''' </summary>
    Private Command As String
    Private BusyCommand As String
    ''' <summary>
    ''' One worker serves every request, so at most one download runs at a time.
    ''' </summary>
    Private WithEvents BWorker As New BackgroundWorker
    Private WithEvents WebC As New WebClient
    ''' <summary>
    ''' Its Tag holds the URL of the waiting request; a later request made while busy overwrites Tag
    ''' and BusyCommand, so only the newest one runs.
    ''' </summary>
    Private WithEvents Timer1 As New System.Windows.Forms.Timer


    Public Sub New()
        ' prepare protocol
        If SystemTools.RunsOnVista Then
            ' SecurityProtocol is process-wide, so this changes the protocol for every later
            ' connection made through ServicePointManager, not only for this class.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        End If
        '----------------------------------------------
        m_APIUrl = "https://eol.org/api/"
        m_WebsiteName = "Encyclopedia of Life"
        m_Website = "https://www.eol.org"

        BWorker.WorkerReportsProgress = True
        BWorker.WorkerSupportsCancellation = True
        Timer1.Interval = 100
        ' DownloadString decodes the response as UTF-8, so non-ASCII names in the JSON come
        ' through intact.
        WebC.Encoding = Encoding.UTF8
    End Sub

    Public Sub Search(ByVal Query As String, Optional ByVal Page As Integer = 1, Optional ByVal Exact As Boolean = False)
        ' Page numbers below 1 become 1, so Page 0 or -3 asks for the first result page.
        If Page < 1 Then Page = 1
        ' The query is URL-encoded and Exact is sent as lowercase "true" or "false"; e.g. "red
        ' fox", page 2, not exact gives q=red+fox&page=2&exact=false.
        Dim Url As String = String.Format(m_APIUrl & "search/1.0.json?q={0}&page={1}&exact={2}", WebUtility.UrlEncode(Query), Page, IIf(Exact, "true", "false"))
        If BWorker.IsBusy Then
            BWorker.CancelAsync()
            BusyCommand = "Search"
            Timer1.Tag = Url
            ' The timer polls the worker every 100 ms and starts this URL once the worker is idle.
            Timer1.Enabled = True
        Else
            Command = "Search"
            BWorker.RunWorkerAsync(Url)
        End If
    End Sub

    Public Sub LoadPage(ByVal ID As String, Optional ByVal ImagePage As Integer = 1, Optional ByVal ImagesPerPage As Integer = 10, Optional ByVal TextsPerPage As Integer = 1)
        ' Maps, videos and sounds are requested with zero per page, so the data objects hold only
        ' images and texts; the language comes from the UI culture via GetLanguageCode.
        Dim Url As String = String.Format(m_APIUrl & "pages/1.0/{0}.json?language={1}&images_page={2}&images_per_page={3}&maps_per_page=0&videos_per_page=0&sounds_per_page=0&texts_per_page={4}&details=true&common_names=true&taxonomy=true&synonyms=false&references=false", ID, GetLanguageCode(), ImagePage, ImagesPerPage, TextsPerPage)
        If BWorker.IsBusy Then
            BWorker.CancelAsync()
            ' Image page 1 counts as a full page load and raises PageComplete; any other image
            ' page raises ImagePageComplete, so callers can add more images without reloading the
            ' page.
            If ImagePage = 1 Then
                BusyCommand = "Page"
            Else
                BusyCommand = "ImagePage"
            End If
            Timer1.Tag = Url
            Timer1.Enabled = True
        Else
            If ImagePage = 1 Then
                Command = "Page"
            Else
                Command = "ImagePage"
            End If
            BWorker.RunWorkerAsync(Url)
        End If
    End Sub

    Public Sub LoadTaxon(ByVal ID As String)
        Dim Url As String = String.Format(m_APIUrl & "hierarchy_entries/1.0/{0}.json?common_names=false&synonyms=false", ID)
        If BWorker.IsBusy Then
            BWorker.CancelAsync()
            BusyCommand = "Taxon"
            Timer1.Tag = Url
            Timer1.Enabled = True
        Else
            Command = "Taxon"
            BWorker.RunWorkerAsync(Url)
        End If
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As System.EventArgs) Handles Timer1.Tick
        ' Command is only replaced here once the worker is idle, so RunWorkerCompleted still sees
        ' the command of the run that just finished.
        If Not BWorker.IsBusy Then
            Timer1.Enabled = False
            Command = BusyCommand
            BWorker.RunWorkerAsync(Timer1.Tag)
        End If
    End Sub

    Private Sub BWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork
        ' Every branch stores either a result object or an exception message in e.Result, never
        ' throws, and lets RunWorkerCompleted tell success from failure by the result's type.
        Dim Json As String = ""

        Select Case Command
            Case "Search"
                Try
                    Json = WebC.DownloadString(e.Argument)
                    Dim Result As EOLSearch = JsonConvert.DeserializeObject(Of EOLSearch)(Json)
                    e.Result = Result
                Catch ex As Exception
                    e.Result = ex.Message
                End Try
            Case "Page", "ImagePage"
                Try
                    Json = WebC.DownloadString(e.Argument)
                    Dim Result As EOLPage = JsonConvert.DeserializeObject(Of EOLPage)(Json)
                    ' A missing vernacularNames list is taken to mean the page came wrapped in a
                    ' taxonConcept object, so the JSON is parsed again as EOLPage2 and the inner
                    ' page is used; if that wrapper is absent too, e.Result becomes Nothing and
                    ' reaches the "Unkown Error" branch.
                    If Result.vernacularNames Is Nothing Then
                        ' not sure about the structure, since this is the first time, we got something different.
                        Dim Result2 As EOLPage2 = JsonConvert.DeserializeObject(Of EOLPage2)(Json)
                        e.Result = Result2.taxonConcept
                    Else
                        e.Result = Result
                    End If
                Catch ex As Exception
                    e.Result = ex.Message
                End Try
            Case "Taxon"
                Try
                    Json = WebC.DownloadString(e.Argument)
                    Dim Result As EOLTaxon = JsonConvert.DeserializeObject(Of EOLTaxon)(Json)
                    e.Result = Result
                Catch ex As Exception
                    e.Result = ex.Message
                End Try
        End Select
    End Sub

    Private Sub BWorker_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BWorker.ProgressChanged
        ' nothing to do, WebC reports no progress
    End Sub

    Private Sub BWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
        ' The Cancelled flag is read from the completion args; when it is set, no result event
        ' fires, only SearchCanceled, whichever command was running.
        If Not e.Cancelled Then
            Select Case Command
                Case "Search"
                    ' A non-EOLSearch result here is the exception message string from DoWork.
                    If TypeOf e.Result Is EOLSearch Then
                        RaiseEvent SearchComplete(e.Result)
                    ElseIf e.Result IsNot Nothing Then
                        RaiseEvent DownloadError(e.Result.ToString)
                    Else
                        RaiseEvent DownloadError("Unkown Error: " & Command)
                    End If
                Case "Page"
                    If TypeOf e.Result Is EOLPage Then
                        RaiseEvent PageComplete(e.Result)
                    ElseIf e.Result IsNot Nothing Then
                        RaiseEvent DownloadError(e.Result.ToString)
                    Else
                        RaiseEvent DownloadError("Unkown Error: " & Command)
                    End If
                Case "ImagePage"
                    If TypeOf e.Result Is EOLPage Then
                        RaiseEvent ImagePageComplete(e.Result)
                    ElseIf e.Result IsNot Nothing Then
                        RaiseEvent DownloadError(e.Result.ToString)
                    Else
                        RaiseEvent DownloadError("Unkown Error: " & Command)
                    End If
                Case "Taxon"
                    If TypeOf e.Result Is EOLTaxon Then
                        RaiseEvent TaxonComplete(e.Result)
                    ElseIf e.Result IsNot Nothing Then
                        RaiseEvent DownloadError(e.Result.ToString)
                    Else
                        RaiseEvent DownloadError("Unkown Error: " & Command)
                    End If
            End Select
        Else
            RaiseEvent SearchCanceled()
        End If
    End Sub

    Private Function GetLanguageCode() As String
        ' The plain two-letter code is kept as a fallback for cultures whose full names and
        ' parents match no supported entry.
        Dim Language As String = Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName
        Dim SupportedLanguages As String() = {"ms", "de", "en", "es", "fr", "gl", "it", "nl", "nb", "oc", "pt-BR", "sv", "tl", "mk", "sr", "uk", "ar", "zh-Hans", "zh-Hant", "ko"}
        ' Region-tagged entries are matched against the culture name and its parents first.
        Dim Culture As Globalization.CultureInfo = Globalization.CultureInfo.CurrentUICulture
        ' Walks from the UI culture up through its parents and stops at the invariant culture,
        ' whose Name is empty; e.g. de-AT fails, then its parent "de" matches, while pt-BR matches
        ' at once.
        Do While Culture IsNot Nothing AndAlso Culture.Name <> ""
            If SupportedLanguages.Contains(Culture.Name) Then
                Return Culture.Name
            End If
            Culture = Culture.Parent
        Loop
        If SupportedLanguages.Contains(Language) Then
            Return Language
        End If
        ' Cultures with no match in the list, such as Japanese, fall back to English texts.
        Return "en"
    End Function

    Shared Function FormatLicense(ByVal License As String) As String
        ' The prefix is 36 characters long (37 with https), so the Substring leaves the license
        ' tail; e.g. a tail of "by-sa/3.0/" splits into "by-sa", "3.0", "" and yields "CC BY-SA
        ' 3.0".
        If License.StartsWith("http://creativecommons.org/licenses/") Then
            If License.EndsWith("publicdomain/") Then
                Return "Public Domain"
            Else
                Dim x As String() = License.Substring(36).Split("/")
                Return "CC " & x(0).ToUpper & " " & x(1)
            End If
        ElseIf License.StartsWith("https://creativecommons.org/licenses/") Then
            If License.EndsWith("publicdomain/") Then
                Return "Public Domain"
            Else
                Dim x As String() = License.Substring(37).Split("/")
                Return "CC " & x(0).ToUpper & " " & x(1)
            End If
        ElseIf License.EndsWith("publicdomain/") Then
            Return "Public Domain"
        Else
            Return License
        End If
    End Function

    ''' <summary>
    ''' Reverses FormatLicense: "CC BY-SA 3.0" loses its leading C and space characters, splits into
    ''' "BY-SA" and "3.0", and becomes the creativecommons.org licenses path ending in "/by-sa/3.0";
    ''' other labels, including "Public Domain", give an empty string.
    ''' </summary>
    Shared Function GetLicenseURL(ByVal License As String) As String
        If License.StartsWith("CC ") Then
            Dim x As String() = License.TrimStart("CC ".ToCharArray).Split(" ")
            Return "https://creativecommons.org/licenses/" & x(0).ToLower & "/" & x(1)
        Else
            Return ""
        End If
    End Function

#Region "EOBSearch Class"

    Public Class EOLSearch
        ' result of the search function
        Public Property totalResults As Integer
        Public Property startIndex As Integer
        Public Property itemsPerPage As Integer
        ''' <summary>
        ''' The first, self, next and last link fields let a caller page on through the results.
        ''' </summary>
        Public Property results As EOLSearchResult()
        Public Property first As String     'HTTP Link
        Public Property self As String     'HTTP Link
        Public Property [next] As String     'HTTP Link
        Public Property last As String     'HTTP Link
    End Class
    Public Class EOLSearchResult
        Public Property id As Integer
        Private m_title As String
        Public Property title As String     ' not always plain text, but actually a (multi-language?) string
            Set(ByVal value As String)
                ' JSON titles pass through this setter during deserialization, so the stored title
                ' has already been converted by Converter.HTML.GetPlainText.
                m_title = Converter.HTML.GetPlainText(value)
            End Set
            Get
                Return m_title
            End Get
        End Property
        Public Property link As String     'HTTP Link
        Public Property content As String
        Public Overrides Function ToString() As String
            ' Returns the snippet text, so a list control bound to these results shows the content
            ' rather than the title.
            Return (content)
        End Function
    End Class
    Public Class EOLPage
        Public Property identifier As Long              ' page ID
        Public Property scientificName As String        ' Name of Page
        ''' <summary>
        ''' Typed as Object so the deserializer accepts the score whether it arrives as a number or
        ''' a string.
        ''' </summary>
        Public Property richness_score As Object        ' Float or String, no Idea
        Public Property synonyms As EOLSynonym()
        Public Property vernacularNames As EOLVernacularName()
        Public Property references As String()
        Public Property taxonConcepts As EOLTaxonConcept()    ' the first entry gives the class, the second order etc.
        Public Property dataObjects As EOLDataObject()      ' includes images, text, links, videos and more
    End Class
    Public Class EOLSynonym
        Public Property synonym As String
        Public Property relationship As String
        Public Property resource As String
    End Class
    Public Class EOLVernacularName
        Public Property vernacularName As String
        Public Property language As String
        Public Property eol_preferred As Boolean

    End Class
    Public Class EOLTaxonConcept
        Public Property identifier As Long
        Public Property scientificName As String
        Public Property nameAccordingTo As String
        Public Property canonicalForm As String
        Public Property sourceIdentifier As String
        Public Property taxonRank As String
        Public Overrides Function ToString() As String
            ' Shows the source of the concept when the object is listed.
            Return (nameAccordingTo)
        End Function
    End Class
    Public Class EOLDataObject
        Public Property identifier As String
        Public Property dataObjectVersionID As Integer
        Public Property dataType As String
        Public Property dataSubtype As String
        Public Property vettedStatus As String
        Public Property dataRating As Double
        Public Property subject As String()
        Public Property mimeType As String
        Public Property created As DateTime
        Public Property modified As DateTime
        Public Property language As String
        Public Property license As String
        Public Property rightsHolder As String
        Public Property source As String
        Public Property description As String
        Public Property references As Object()
        Public Property title As String
        Public Property rights As String
        Public Property audience As String()
        ''' <summary>
        ''' Nullable size and coordinate fields stay Nothing when the JSON omits them or gives null,
        ''' which keeps text entries apart from images that have real dimensions.
        ''' </summary>
        Public Property height As Integer?
        Public Property width As Integer?
        Public Property crop_x As String
        Public Property crop_y As String
        Public Property crop_width As String
        Public Property mediaURL As String
        Public Property eolMediaURL As String
        Public Property eolThumbnailURL As String
        Public Property location As String
        Public Property latitude As Double?
        Public Property longitude As Double?
    End Class
    Public Class EOLPage2
        ''' <summary>
        ''' Wrapper for the page shape handled in DoWork, where the page sits under a taxonConcept
        ''' key instead of at the top level.
        ''' </summary>
        Public Property taxonConcept As EOLPage
    End Class
    Public Class EOLTaxon
        Public Property sourceIdentifier As String
        Public Property taxonID As Integer
        ''' <summary>
        ''' Nullable so an entry without a parent, such as a root of the hierarchy, still
        ''' deserializes.
        ''' </summary>
        Public Property parentNameUsageID As Integer?
        Public Property taxonConceptID As Integer
        Public Property scientificName As String
        Public Property taxonRank As String
        Public Property source As String
        Public Property nameAccordingTo As String()
        ''' <summary>
        ''' Ancestors carry the same fields as the taxon itself, minus the name sources and nested
        ''' ancestors.
        ''' </summary>
        Public Property ancestors As EOLAncestor()
    End Class

    Public Class EOLAncestor
        Public Property sourceIdentifier As String
        Public Property taxonID As Integer
        Public Property parentNameUsageID As Integer?
        Public Property taxonConceptID As Integer
        Public Property scientificName As String
        Public Property taxonRank As String
        Public Property source As String
    End Class

#End Region

End Class
End Namespace
