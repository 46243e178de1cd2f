' Copies a user's dive log from the Uemis website into the local Logbook database, doing all
' network and file work on a BackgroundWorker. DownloadDiveList logs in, pages through the online
' dive list to collect dive IDs, then downloads and caches each header XML and fills m_DiveList,
' IndexList and FileList in step. DownloadDives fetches footer XML for chosen IDs, turns them into
' positions in IndexList and runs the Import.Uemis engine on the files gathered by the list
' download, writing rows back through LogDB. A list download must therefore come first. Progress
' text and errors reach the base class events, with the shared ErrorText becoming the worker
' result.
Imports System.ComponentModel
Imports System.Net
Imports System.Text
Imports System.Web
Imports System.Xml

Namespace Alrevo.Sync
Public Class Uemis
    Inherits WebAPI

    ''' <summary>
    ''' Runs one job at a time; a start request while it is busy is ignored.
    ''' </summary>
    Private WithEvents BWorker As New BackgroundWorker
    ''' <summary>
    ''' The import engine's ImportProgress and ImportError events are forwarded to the worker's
    ''' progress and to ErrorText.
    ''' </summary>
    Private WithEvents clsUemisImp As New Import.Uemis

    ''' <summary>
    ''' Chooses the job DoWork runs and the event RunWorkerCompleted raises.
    ''' </summary>
    Private Command As String
    Private LoginUrl As String
    Private DiveListUrl As String
    ''' <summary>
    ''' FileList and IndexList stay parallel to m_DiveList, so position i in each refers to the same
    ''' dive.
    ''' </summary>
    Private FileList As New List(Of String)
    Private IndexList As New List(Of Long)
    ''' <summary>
    ''' Holds cached headers dive{ID}.xml, footers obtavan{ID}.xml and empty dive{ID}.tmp markers
    ''' for listed IDs whose header is not yet parsed.
    ''' </summary>
    Private TempFolder As String

    Private http As New HTTPWorker
    Private rsp As HttpWebResponse

    ''' <summary>
    ''' Cleared at the start of each worker run and returned as its result when not empty.
    ''' </summary>
    Private ErrorText As String

    Public Sub New()
        m_APIUrl = "https://www.uemis.com/en/sda_logbook/data_src/"
        LoginUrl = "https://www.uemis.com/en/user/login"
        DiveListUrl = "https://www.uemis.com/en/sda_logbook/list"
        m_WebsiteName = "myUemis"
        m_Website = "https://www.uemis.com"
        m_UserAgent = "Mozilla/5.0"

        TempFolder = AppDataPath & "Uemis\"

        If lngDLL.SelectedLanguage = Language.eLanguages.German Then
            m_RegisterUrl = "https://www.uemis.com/de/user/register"
            m_ProfileUrl = "https://www.uemis.com/de/myuemis"
        Else
            m_RegisterUrl = "https://www.uemis.com/en/user/register"
            m_ProfileUrl = "https://www.uemis.com/en/myuemis"
        End If

        ' Without this, ReportProgress throws InvalidOperationException.
        BWorker.WorkerReportsProgress = True

        clsUemisImp.KeepDiveNumbers = True
        clsUemisImp.UpdateDives = False
    End Sub

    Public Property KeepDiveNumbers As Boolean
        Get
            Return clsUemisImp.KeepDiveNumbers
        End Get
        Set(value As Boolean)
            clsUemisImp.KeepDiveNumbers = value
        End Set
    End Property

    Public Property UpdateDives As Boolean
        Get
            Return clsUemisImp.UpdateDives
        End Get
        Set(value As Boolean)
            clsUemisImp.UpdateDives = value
        End Set
    End Property

    Public Property UpdateIDs As List(Of Integer)
        Get
            Return clsUemisImp.UpdateIDs
        End Get
        Set(value As List(Of Integer))
            clsUemisImp.UpdateIDs = value
        End Set
    End Property

    Public Property OnlyNewDives As Boolean = True

    Public Sub DownloadDiveList()
        Command = "DownloadList"
        If Not BWorker.IsBusy Then
            BWorker.RunWorkerAsync()
        End If
    End Sub

    Public Sub DownloadDives(ByVal DiveIDs As List(Of Long))
        If DiveIDs.Count <> 0 Then
            If Not BWorker.IsBusy Then
                Command = "DownloadDives"
                BWorker.RunWorkerAsync(DiveIDs)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns every known dive ID, highest first: IDs with a cached header, IDs left as .tmp
    ''' markers by an earlier run, and IDs newly found on the list pages.
    ''' </summary>
    Private Function GetDiveIDs() As List(Of Long)
        Dim ret As New List(Of Long)
        Dim Store As New List(Of Long)
        Dim DText, DFileID As String
        Dim DID As Long
        Dim ID(-1) As String

        Dim NewDives As Integer
        Dim CurOffset As Integer

        If Not IO.Directory.Exists(TempFolder) Then IO.Directory.CreateDirectory(TempFolder)

        ID = IO.Directory.GetFiles(TempFolder, "dive*.xml")
        For Each DFileID In ID
            DFileID = IO.Path.GetFileNameWithoutExtension(DFileID)
            ' The pattern "dive*.xml" also matches the obtavan footers, so those are excluded.
            ' Store holds the IDs whose header is already cached.
            If Not DFileID.StartsWith("obtavan") Then Store.Add(Converter.Format.ToNumericLng(DFileID.Replace("dive", "")))
        Next
        Store.Sort()

        Try

            'Login
            http.Url = LoginUrl
            ' SetHttpSettings posts the credentials with every request, so the login response text
            ' is not used.
            SetHttpSettings()
            rsp = http.SendRequest()
            DText = http.ResponseText.ToString

            ret.Clear()
            ID = IO.Directory.GetFiles(TempFolder, "dive*.tmp")
            If ID.Length = 0 Then
                CurOffset = 0
            Else
                For Each DFileID In ID
                    DFileID = IO.Path.GetFileNameWithoutExtension(DFileID)
                    ret.Add(Converter.Format.ToNumericLng(DFileID.Replace("dive", "")))
                Next

                ' Resumes a page before the last full page of markers, stepping by ten: 25 markers
                ' give Floor(2.5)=2, then (2-1)*10 = offset 10; 5 markers give -10, clamped to 0.
                CurOffset = Math.Max(0, (Math.Floor(ID.Length / 10) - 1) * 10)
            End If

            'Download Dive List
            Do
                http.Url = DiveListUrl & String.Format("//(offset)/{0}", CurOffset)
                SetHttpSettings()
                rsp = http.SendRequest()
                DText = http.ResponseText.ToString
                ' Counts links on this page that have no cached header, including ones already in
                ' ret, so re-read pages keep the loop going. The loop stops at the first page
                ' without such an ID.
                NewDives = 0
                ' IDs gathered before the denial are still returned.
                If DText.Contains("Access denied") Then
                    ErrorText = lngDLL.LoadText(21502)
                    Exit Do
                End If

                For Each DFileID In Tools.Web.GetLinks(DText, m_Website)
                    If DFileID.Contains("sda/view/dive/") Then
                        ' Takes the text after the marker; only a purely numeric remainder is
                        ' accepted as an ID.
                        DFileID = DFileID.Substring(DFileID.IndexOf("sda/view/dive/") + "sda/view/dive/".Length)

                        If IsNumeric(DFileID) Then
                            DID = CLng(DFileID)
                            If Not Store.Contains(DID) Then
                                If Not ret.Contains(DID) Then
                                    ret.Add(DID)
                                    ' The empty marker lets an interrupted run resume from the
                                    ' offset computed above.
                                    IO.File.WriteAllText(TempFolder & String.Format("dive{0}.tmp", DID), "")
                                End If
                                NewDives = NewDives + 1
                            End If
                        End If
                    End If
                Next

                CurOffset = CurOffset + 10
                BWorker.ReportProgress(0, String.Format("Download Dive List ({0} dives)", ret.Count))
            Loop Until NewDives = 0

            ' Skipped when an exception occurs, so cached IDs are then missing from the result.
            ret.AddRange(Store)

        Catch ex As Exception
            ErrorText = ex.Message
        End Try

        ' Highest ID first, which ParseDiveList relies on to stop early when OnlyNewDives is set.
        ret.Sort()
        ret.Reverse()

        Return ret
    End Function

    Private Sub ParseDiveList(ByVal DiveIDs As List(Of Long))
        Dim xDoc As New XmlDocument
        Dim xNode As XmlNode
        Dim DiveID As Long
        Dim CurDate, LastDate As DateTime
        Dim DText, FName As String
        Dim CurDive As Logbook.Dive
        Dim LastDiveFound As Boolean = False
        Dim Cnt As Integer

        m_DiveList.Clear()
        IndexList.Clear()
        FileList.Clear()

        Cnt = 0

        ' LastDate is only read when OnlyNewDives is true.
        If OnlyNewDives Then LastDate = GetLastDive()

        If Not IO.Directory.Exists(TempFolder) Then IO.Directory.CreateDirectory(TempFolder)

        For Each DiveID In DiveIDs
            'Download Header XML
            FName = TempFolder & String.Format("dive{0}.xml", DiveID)

            If Not IO.File.Exists(FName) Then
                Try
                    http.Url = m_APIUrl & DiveID.ToString & "/dive"
                    SetHttpSettings()
                    rsp = http.SendRequest()
                    DText = http.ResponseText.ToString

                    ' A response without an XML declaration is not cached, so the dive is skipped
                    ' below and retried on a later run.
                    If DText.Contains("<?xml") Then
                        IO.File.WriteAllText(FName, DText, Encoding.UTF8)
                    End If
                Catch ex As Exception
                    If IO.File.Exists(FName) Then IO.File.Delete(FName)
                End Try
            End If

            If IO.File.Exists(FName) Then
                Try
                    ' Stops the document from loading external resources such as DTDs.
                    xDoc.XmlResolver = Nothing
                    xDoc.Load(FName)
                    xNode = xDoc.SelectSingleNode("dive")

                    CurDive = New Logbook.Dive
                    CurDive.ID = DiveID
                    CurDive.Number = CLng(Converter.XML.GetXMLValue(xNode.SelectSingleNode("dive_no"), Converter.XML.NodeType.TypeInteger))
                    CurDate = CDate(Converter.XML.GetXMLValue(xNode.SelectSingleNode("date"), Converter.XML.NodeType.TypeDate))
                    CurDive.Divedate = CurDate

                    ' Drops seconds, so a dive at 10:15:42 compares as 10:15:00.
                    CurDate = New Date(CurDate.Year, CurDate.Month, CurDate.Day, CurDate.Hour, CurDate.Minute, 0)

                    ' The first dive not newer than the logbook ends the scan and is itself not
                    ' listed.
                    If OnlyNewDives AndAlso CurDate <= LastDate Then
                        LastDiveFound = True
                    Else
                        ' Inserting at the front reverses the descending input, so these lists end
                        ' up lowest ID first.
                        m_DiveList.Insert(0, CurDive)
                        IndexList.Insert(0, DiveID)
                        FileList.Insert(0, FName)
                    End If

                    'Delete Temp File
                    FName = TempFolder & String.Format("dive{0}.tmp", DiveID)
                    If IO.File.Exists(FName) Then IO.File.Delete(FName)

                    If LastDiveFound Then Exit For
                Catch ex As Exception
                    ' If loading fails before FName is switched, the cached header is deleted so
                    ' the next run downloads it again.
                    If IO.File.Exists(FName) Then IO.File.Delete(FName)
                End Try
            End If

            Cnt = Cnt + 1
            ' E.g. the 3rd of 12 headers reports CInt(3/12*100) = 25.
            BWorker.ReportProgress(CInt(Cnt / DiveIDs.Count * 100), String.Format("Download Dive Header {0}/{1}", Cnt, DiveIDs.Count))
        Next

        ' The engine's file order matches IndexList, which ParseDives uses to select dives.
        clsUemisImp.ImportFiles = FileList.ToArray
    End Sub

    Private Sub ParseDives(DiveIDs As List(Of Long))
        clsUemisImp.PreviewListSel.Clear()

        Dim DiveID As Long
        Dim FName, DText As String

        Dim i, Cnt As Integer

        Cnt = 0
        ' DownloadDives rejects an empty list, so this division never divides by zero.
        BWorker.ReportProgress(CInt(Cnt / DiveIDs.Count * 100), String.Format("Download Dive Footer {0}/{1}", Cnt, DiveIDs.Count))

        For Each DiveID In DiveIDs
            'Download Footer XML
            FName = TempFolder & String.Format("obtavan{0}.xml", DiveID)

            ' A cached footer is reused; a failed download leaves no file and is retried next
            ' time.
            If Not IO.File.Exists(FName) Then
                http.Url = m_APIUrl & DiveID.ToString & "/obtavan"
                SetHttpSettings()
                Try
                    rsp = http.SendRequest()
                    DText = http.ResponseText.ToString

                    If DText.Contains("<?xml") Then
                        IO.File.WriteAllText(FName, DText, Encoding.UTF8)
                    End If
                Catch ex As Exception
                    ' The loop continues; a later error message replaces this one.
                    ErrorText = ex.Message
                End Try
            End If

            Cnt = Cnt + 1
            BWorker.ReportProgress(CInt(Cnt / DiveIDs.Count * 100), String.Format("Download Dive Footer {0}/{1}", Cnt, DiveIDs.Count))
        Next

        'Add Index für new Download
        For i = 0 To IndexList.Count - 1
            ' Positions refer to IndexList from the last list download: IndexList {101,105,110}
            ' with DiveIDs {110} adds 2. IDs absent from IndexList are ignored.
            If DiveIDs.Contains(IndexList(i)) Then clsUemisImp.PreviewListSel.Add(i)
        Next

        'Dive Import
        Import.ImportBase.NextID = LogDB.GetNextID("Logbook")
        LogDB.LoadData("SELECT * FROM Logbook ORDER BY Number", "WebLogbook")
        clsUemisImp.DiveTable = LogDB.DBTable
        clsUemisImp.Import()
        LogDB.UpdateData(LogDB.DBTable)

        BWorker.ReportProgress(100, "Import Complete")
    End Sub

    ''' <summary>
    ''' Takes the row with the highest Number, then the latest Entrytime, and combines its date and
    ''' entry time. If that fails, the date alone is used. An empty logbook gives 1 Jan 2000, so any
    ''' later dive counts as new.
    ''' </summary>
    Private Function GetLastDive() As DateTime
        LogDB.LoadData("SELECT Divedate, Entrytime, Divetime FROM Logbook ORDER BY Number DESC, Entrytime DESC", "Logbook")

        If LogDB.DBTable.Rows.Count > 0 Then
            Try
                Return Converter.Format.CombineDateTime(LogDB.DBTable.Rows(0)("Divedate"), LogDB.DBTable.Rows(0)("Entrytime"))
            Catch ex As Exception
                Return Converter.Format.ToDateOrNow(LogDB.DBTable.Rows(0)("Divedate"))
            End Try
        Else
            Return New Date(2000, 1, 1)
        End If
    End Function

    ''' <summary>
    ''' Called before every request; each one posts the Login and Password form values. A timeout of
    ''' -1 means the request never times out.
    ''' </summary>
    Private Sub SetHttpSettings()
        http.Type = HTTPRequestType.Post
        http.RequestObject.UserAgent = UserAgent
        http.RequestObject.Timeout = -1
        http.RequestObject.KeepAlive = False
        http.RequestObject.Headers.Add("Pragma", "no-cache")

        http.AddValue("Login", m_Username)
        http.AddValue("Password", m_Password)
    End Sub

#Region "Background Thread"
    Private Sub BWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork
        ErrorText = ""

        ' The list job chains ID collection into header parsing.
        Select Case Command
            Case "DownloadList"
                BWorker.ReportProgress(0, "Download Dive List")
                ParseDiveList(GetDiveIDs())
            Case "DownloadDives"
                ParseDives(e.Argument)
        End Select

        ' RunWorkerCompleted treats any non-empty result as an error.
        If ErrorText <> "" Then
            e.Result = ErrorText
        End If
    End Sub

    Private Sub BWorker_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles BWorker.ProgressChanged
        ' Both list-stage messages begin with this prefix; the third argument is true only for
        ' them.
        If e.UserState.ToString.StartsWith("Download Dive List") Then
            EventProgressChanged(e.ProgressPercentage, e.UserState.ToString, True)
        Else
            EventProgressChanged(e.ProgressPercentage, e.UserState.ToString, False)
        End If
    End Sub

    Private Sub BWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
        ' An exception left unhandled in DoWork arrives here as e.Error.
        If e.Error IsNot Nothing Then
            EventErrorOccurred(e.Error.Message)
        ElseIf Converter.Format.ToNormalString(e.Result) = "" Then
            If Command = "DownloadList" Then
                EventDiveListComplete(Command)
            Else
                EventTransferComplete()
            End If
        Else
            EventErrorOccurred(e.Result.ToString)
        End If
    End Sub

    Private Sub clsUemisImp_ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer) Handles clsUemisImp.ImportProgress
        BWorker.ReportProgress(CInt(CurCount / Count * 100), String.Format("Import Dive {0}/{1}", CurCount, Count))
    End Sub

    Private Sub clsUemisImp_ImportError(ErrorMessage As String) Handles clsUemisImp.ImportError
        ' Stored and reported when the worker completes; a later error replaces an earlier one.
        ErrorText = ErrorMessage
    End Sub
#End Region

#Region "Overrides"
    ''' <summary>
    ''' Left empty; completion is reported from the worker's RunWorkerCompleted handler.
    ''' </summary>
    Protected Overrides Sub AsyncComplete(Result As String)
    End Sub
#End Region

End Class
End Namespace
