' Uploads selected logbook dives to the DAN web service on a background worker and reports
' progress, errors and completion through events inherited from WebAPI. UploadDives hands a list
' of dive IDs to the worker. The worker loads each dive row, builds a Dive with its gas switches
' and sampled profile, sends it with a synchronous call and reports a progress step. Both the
' per-dive and the asynchronous result handlers read the reply as a DanResult, where code "000"
' means success.
Imports System.ComponentModel
Imports System.Web.Services.Protocols
Imports Newtonsoft.Json

Namespace Alrevo.Sync.DAN
Public Class DAN
    Inherits WebAPI

#Region "constructor"
    Public Sub New()
        m_WebsiteName = "DAN Diver Safety Guardian"
        m_Website = "https://www.diversafetyguardian.org"
        m_ProfileUrl = "https://www.diversafetyguardian.org"
        m_RegisterUrl = "https://diversafetyguardian.org/site/login"
        ' ReportProgress throws unless this is enabled, so DoWork depends on it.
        BWorker.WorkerReportsProgress = True
    End Sub
#End Region
#Region "declarations"
    'DWC Login data
    Private Const Token As String = "YOUR_DAN_API_TOKEN"
    Private Const SoftwareCode As String = "DL6" ' for Alrevo 6
    Private WithEvents clsDanApi As New ApiControllerService
    Private WithEvents BWorker As New BackgroundWorker
    ''' <summary>
    ''' When set, each upload passes 1 instead of 0 as the last argument of uploadDive.
    ''' </summary>
    Public Property DebugMode As Boolean
#End Region
#Region "Synchronizing with DAN"
    Public Sub UploadDives(IDs As List(Of Integer))
        ' An empty list or a running upload makes the call return without raising any event.
        If IDs.Count = 0 OrElse BWorker.IsBusy = True Then Exit Sub
        BWorker.RunWorkerAsync(IDs)
    End Sub

    Private Sub clsDanApi_uploadDiveCompleted(sender As Object, e As uploadDiveCompletedEventArgs) Handles clsDanApi.uploadDiveCompleted
        OutputResult(JsonConvert.DeserializeObject(Of DanResult)(e.Result))
    End Sub

    ''' <summary>
    ''' Any code other than "000" raises an error that shows both the code and the service's
    ''' description.
    ''' </summary>
    Private Sub OutputResult(res As DanResult)
        If res.code = "000" Then
            EventProgressChanged(100, lngDLL.LoadText(12038), False)
            EventTransferComplete()
        Else
            EventErrorOccurred("Error " & res.code & ": " & res.description)
        End If
    End Sub

    Private Sub BWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork
        Dim User As New DanUser
        Dim ID As Integer
        Dim ls As List(Of Integer)
        Dim currow As DataRow
        Dim Counter As Integer

        BWorker.ReportProgress(0, lngDLL.LoadText(12037))
        Counter = 0

        ls = e.Argument
        User.dan_id = [Username]
        User.dan_password = [Password]

        For Each ID In ls
            ' An ID that does not match exactly one row is skipped and does not advance Counter,
            ' so progress can stay below 100 until completion.
            LogDB.LoadData("SELECT * FROM Logbook WHERE ID = " & ID.ToString, "Logbook")
            If LogDB.DBTable.Rows.Count = 1 Then
                currow = LogDB.DBTable.Rows(0)
                Dim Tanks = Logbook.Collections.GetTankList(ID)
                Dim DiveNumber As Integer = Converter.Format.ToNumericInt(currow.Item("Number"))

                Dim Dive As Dive = New Dive
                With Dive
                    .apnea = 0 'Not yet supported

                    .softwarecode = SoftwareCode

                    Dim StartDT As DateTime = Converter.Format.CombineDateTime(currow.Item("Divedate"), currow.Item("Entrytime"))
                    ' The unquoted T is not a format specifier, so it is copied as a literal
                    ' separator between date and time.
                    .startime = StartDT.ToString("yyyy-MM-ddTHH':'mm':'ss")
                    If Alrevo.Logbook.Dive.IsRebreatherDive(Tanks) Then
                        .divetype = 2
                    Else
                        .divetype = 1
                    End If
                End With

                'Mapping tanks and gaswitches
                Dim LinkTankGasSwitch As New Dictionary(Of Integer, Integer) 'Tank.ID-GasList-Index+1
                LinkTankGasSwitch.Clear()
                Dim Gasswitches As List(Of GasSwitch) = New List(Of GasSwitch)
                Gasswitches.Clear()
                For Each t In Tanks
                    ' Gas-switch ids are numbered 1..n in tank order, so tanks with IDs 17 and 42
                    ' become switches 1 and 2. A repeated tank ID makes Add throw.
                    LinkTankGasSwitch.Add(t.ID, LinkTankGasSwitch.Count + 1)
                    Gasswitches.Add(New GasSwitch() With {
                                                    .id = LinkTankGasSwitch(t.ID),
                                                    .o2 = CInt(t.O2),
                                                    .he = CInt(t.He),
                                                    .volume = Converter.Format.ToNumericInt(t.Tanksize)
                                                })
                Next
                Dive.gasswitches = Gasswitches.ToArray

                'Converting and storing Profile Data
                Dim Builder As New Logbook.ProfileBuilder
                Builder.Interval = Converter.Format.ToNumericInt(currow.Item("ProfileInt"))
                Builder.Profile(1) = Converter.Format.ToNormalString(currow.Item("Profile"))
                Builder.Profile(2) = Converter.Format.ToNormalString(currow.Item("Profile2"))
                Builder.CalcProfilePoints()

                Dim ProfileList As List(Of Profile) = New List(Of Profile)
                ProfileList.Clear()
                Dim i As Integer
                Dim p As Profile
                Dim LastTankID = -1
                ' Exceptions in this loop, such as a tank ID missing from the map, fall outside
                ' the Try, end the worker and reach RunWorkerCompleted as e.Error.
                For i = 0 To Builder.ProfilePoints(1) - 1
                    p = New Profile
                    ' Sample times are index times interval, so with an interval of 10 the fourth
                    ' point (i = 3) is at 30.
                    p.time = (i * Builder.Interval)
                    p.depth = Math.Round(Builder.GetDepth(i, True), 1)
                    p.temperature = Math.Round(Builder.GetTemperature(i, True), 1)
                    p.tank_pressure = Math.Round(Builder.GetPress1(i, True))
                    Dim tID = Builder.GetTankID(i)
                    ' A gas switch is only tagged where the tank changes. LastTankID starts at -1,
                    ' so the first point also gets one.
                    If LastTankID <> tID Then
                        p.gasswitch_id = LinkTankGasSwitch(tID)
                        LastTankID = tID
                    End If
                    If Dive.divetype = 2 Then ' rebreather
                        p.ppo2 = Math.Round(Builder.GetPPO2(i, 1), 1)
                        p.pphe = 0
                    End If
                    ProfileList.Add(p)
                Next
                Dive.profile = ProfileList.ToArray

                'Final call for BW
                Dim dr As DanResult
                Try
                    Dim res As String = clsDanApi.uploadDive(User, Token, Dive, IIf(DebugMode, 1, 0))
                    dr = JsonConvert.DeserializeObject(Of DanResult)(res)
                    Counter = Counter + 1
                    If dr.code = "000" Then
                        ' The percentage is counted over all requested IDs, so 1 of 3 gives 33.3,
                        ' which is converted to 33 when passed as an Integer.
                        BWorker.ReportProgress((Counter / ls.Count * 100), lngDLL.LoadText(12037))
                    Else
                        ' A rejected dive is only reported as a progress message. The loop goes
                        ' on, and the run still ends as complete.
                        BWorker.ReportProgress((Counter / ls.Count * 100), "Error uploading #" & CStr(DiveNumber) & ": " & dr.description & " (" & dr.code & ")")
                    End If
                Catch ex As Exception
                    ' A thrown call stops the remaining dives, and the message comes back as the
                    ' worker's Result.
                    e.Result = "Error: " & ex.Message
                    Exit Sub
                End Try
            End If
        Next
    End Sub

    Private Sub BWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BWorker.ProgressChanged
        EventProgressChanged(e.ProgressPercentage, e.UserState.ToString, False)
    End Sub

    Private Sub BWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
        ' A null Result means no exception was caught in DoWork, so the run counts as complete
        ' even if the service rejected some dives.
        If e.Error IsNot Nothing Then
            EventErrorOccurred("Error: " & e.Error.Message)
        ElseIf e.Result Is Nothing Then
            EventProgressChanged(100, lngDLL.LoadText(12038), False)
            EventTransferComplete()
        Else
            EventErrorOccurred(CStr(e.Result))
        End If
    End Sub


    ''' <summary>
    ''' Left empty, because completion is raised from the worker's completed handler.
    ''' </summary>
    Protected Overrides Sub AsyncComplete(Result As String)

    End Sub
#End Region

End Class
''' <summary>
''' Holds the JSON reply from uploadDive, where code "000" signals success and description explains
''' any other code.
''' </summary>
Public Class DanResult
    Public Property code As String
    Public Property description As String
End Class
End Namespace
