' Writes the rows of the dive table to a Google Earth KML file on a BackgroundWorker thread.
' Export starts the worker. DoWork builds an XmlDocument with one shared icon style and a folder
' holding one Placemark per row, reports progress after each row, then saves the document to
' m_ExportFile. The ProgressChanged and RunWorkerCompleted handlers turn the worker's
' notifications into the ExportProgress, ExportError and ExportComplete events, and a run without
' error ends by calling OpenFile. DoWork reads the public properties while it runs, so set them
' before calling Export.
Imports System.ComponentModel
Imports Alrevo.Calculations.Units
Imports Alrevo.Converter
Imports Alrevo.Tools.Graphic
Imports Alrevo.Tools.SystemTools

Namespace Alrevo.Export
    Public Class GoogleEarth
        Inherits ExportBase

        Public Event ExportProgress(ByVal Progress As Integer, ByVal Message As String)
        Public Event ExportComplete()
        Public Event ExportError(ByVal Message As String)
        ''' <summary>
        ''' One worker per instance, so each instance can run only one export at a time.
        ''' </summary>
        Dim WithEvents BWorker As New BackgroundWorker
        ''' <summary>
        ''' Local path of the default pin image. It becomes the icon href whenever UseCustomIcon is
        ''' False.
        ''' </summary>
        Private FlagImage As String
        Public Const SaveFileFilter As String = "Google Earth (*.kml)|*.kml"

        <DefaultValue("Diving Log")>
        Public Property RootFolderName As String = "Diving Log"
        Public Property UseCustomIcon As Boolean = False
        Public Property CustomIconURL As String = ""
        Public Property ExportComments As Boolean = True
        Public Property ExportDepth As Boolean = False
        ''' <summary>
        ''' ViewRange, ViewTilt and ViewHeading are copied into every placemark's LookAt.
        ''' ViewAltitude becomes the third value of every Point coordinate.
        ''' </summary>
        Public Property ViewRange As Double = 20000
        Public Property ViewTilt As Double = 0
        Public Property ViewHeading As Double = 0
        Public Property ViewAltitude As Double = 0

        Public Sub New()
            ' FlagImage is assigned before the image is saved, so the href still points at this
            ' path if saving fails. Any exception is swallowed, so construction never fails here.
            Try
                FlagImage = AppDataPath & "MapPinPlace.png"
                SaveImageToFile(GetImageFromResource("Logbook/Images/Map/MapPinPlace.png"), FlagImage)

            Catch ex As Exception

            End Try
        End Sub

        Public Overrides Sub Export()

            BWorker.WorkerReportsProgress = True

            ' A call made while an export is still running is silently ignored and raises no
            ' event.
            If BWorker.IsBusy = False Then
                BWorker.RunWorkerAsync()
            End If

        End Sub

        Private Sub BWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork
            'Calculate the max steps for the progress bar
            Dim MaxSteps As Integer = m_DiveTable.Select.Length
            ' With an empty table the loop never runs, so no progress is reported and the division
            ' by MaxSteps never happens.
            Dim CurrentStep As Integer = 0

            ' With no export path nothing is built or saved, but the completed handler still
            ' raises ExportComplete and calls OpenFile.
            If m_ExportFile <> "" Then
                Dim dRow As DataRow
                Dim z, x As String

                Dim Value As String


                Dim doc As System.Xml.XmlDocument = New System.Xml.XmlDocument
                Dim el As System.Xml.XmlElement = doc.CreateElement("kml")
                el.SetAttribute("xmlns", "http://earth.google.com/kml/2.2")
                doc.AppendChild(el)

                Dim decl As System.Xml.XmlDeclaration = doc.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
                doc.InsertBefore(decl, el)

                Dim el1 As System.Xml.XmlElement = doc.CreateElement("Document")
                el.AppendChild(el1)

                Dim el2 As System.Xml.XmlElement = doc.CreateElement("name")
                el2.InnerText = Me.RootFolderName
                el1.AppendChild(el2)

                el2 = doc.CreateElement("open")
                el2.InnerText = "1"
                el1.AppendChild(el2)

                el2 = doc.CreateElement("description")
                el2.InnerText = "www.logbook.example"
                el1.AppendChild(el2)

                el2 = doc.CreateElement("Style")
                ' This id must match the "#AlrevoIcon" styleUrl that every placemark refers to,
                ' or the placemarks lose their icon.
                el2.SetAttribute("id", "AlrevoIcon") 'Must have AlrevoIcon!!!
                el1.AppendChild(el2)

                Dim el5 As System.Xml.XmlElement = doc.CreateElement("IconStyle")
                el2.AppendChild(el5)

                Dim el6 As System.Xml.XmlElement = doc.CreateElement("Icon")
                el5.AppendChild(el6)

                Dim el7 As System.Xml.XmlElement = doc.CreateElement("href")
                ' Only one Style exists, so the icon chosen here applies to every placemark.
                If Me.UseCustomIcon = True Then
                    el7.InnerText = Me.CustomIconURL
                Else
                    el7.InnerText = Me.FlagImage
                End If

                el6.AppendChild(el7)

                el2 = doc.CreateElement("Folder")
                el1.AppendChild(el2)

                ' From here on, el1 is the Folder, so every placemark below is added inside it
                ' rather than directly under Document.
                el1 = el2

                el2 = doc.CreateElement("name")
                el2.InnerText = "Dive Sites"
                el1.AppendChild(el2)

                el2 = doc.CreateElement("open") 'open (=1) - Folder initial state open
                el2.InnerText = "1"
                el1.AppendChild(el2)

                ' Inside each Placemark, children are added in this order: description (optional),
                ' name, LookAt, styleUrl, Point.
                For Each dRow In m_DiveTable.Rows
                    el2 = doc.CreateElement("Placemark")

                    el1.AppendChild(el2)

                    Value = ""
                    If ExportDepth = True Then
                        ' Depth is rounded to whole feet only when feet are selected and the value
                        ' is not null. Otherwise the raw value is formatted by ToNumericString.
                        If UnitFeet = True AndAlso IsNull(dRow("MaxDepth")) = False Then
                            Value = System.Math.Round(ToFeet(CSng(dRow("MaxDepth")))).ToString
                        Else
                            Value = ToNumericString(dRow("MaxDepth"))
                        End If

                        If Value <> "" Then
                            ' The depth gets a label and unit suffix only when the formatting
                            ' produced text, so an empty depth leaves Value empty.
                            Value = lngDLL.LoadText(4522) & " " & Value & GetDepthString(UnitFeet)
                        End If

                    End If

                    If ExportComments = True Then
                        ' The two line breaks separate comments from depth only when depth text
                        ' exists, so a comment-only description has no leading blank lines.
                        If Value <> "" Then
                            Value = Value & ControlChars.NewLine & ControlChars.NewLine
                        End If
                        Value = Value & ToNormalString(dRow("Comments"))
                    End If

                    ' No description element is written when both depth and comments are empty or
                    ' both are switched off.
                    If Value <> "" Then
                        el5 = doc.CreateElement("description")
                        el5.InnerText = Value
                        el2.AppendChild(el5)
                    End If


                    el5 = doc.CreateElement("name")
                    el5.InnerText = ToNormalString(dRow("Place"))
                    el2.AppendChild(el5)

                    el5 = doc.CreateElement("LookAt")
                    el2.AppendChild(el5)

                    ' z holds the longitude and x the latitude. Each is converted once and reused
                    ' for both LookAt and Point.
                    z = ToNormalString(dRow("Lon"))
                    z = NumberToXMLString(WG84ToDouble(z))
                    x = ToNormalString(dRow("Lat"))
                    x = NumberToXMLString(WG84ToDouble(x))

                    el7 = doc.CreateElement("longitude")
                    el7.InnerText = z
                    el5.AppendChild(el7)

                    el7 = doc.CreateElement("latitude")
                    el7.InnerText = x
                    el5.AppendChild(el7)

                    el7 = doc.CreateElement("range")
                    el7.InnerText = NumberToXMLString(Me.ViewRange)
                    el5.AppendChild(el7)

                    el7 = doc.CreateElement("tilt")
                    el7.InnerText = NumberToXMLString(Me.ViewTilt)
                    el5.AppendChild(el7)

                    el7 = doc.CreateElement("heading")
                    el7.InnerText = NumberToXMLString(Me.ViewHeading)
                    el5.AppendChild(el7)

                    el5 = doc.CreateElement("styleUrl")
                    el5.InnerText = "#AlrevoIcon"
                    el2.AppendChild(el5)

                    el5 = doc.CreateElement("Point")
                    el2.AppendChild(el5)

                    el7 = doc.CreateElement("coordinates")
                    ' KML lists coordinates as longitude, latitude, altitude, which is why z comes
                    ' before x.
                    el7.InnerText = z & "," & x & "," & NumberToXMLString(ViewAltitude)
                    el5.AppendChild(el7)

                    CurrentStep += 1
                    ' With 3 rows, CInt rounds 33.3, 66.7 and 100 to 33, 67 and 100, so the final
                    ' row always reports 100.
                    BWorker.ReportProgress(CInt(CurrentStep / MaxSteps * 100), lngDLL.LoadText(12036) & " " & CurrentStep.ToString & "/" & MaxSteps.ToString)

                Next

                ' Any exception in DoWork, including a failed save, ends the worker and reaches
                ' the completed handler as e.Error.
                doc.Save(m_ExportFile)
            End If

        End Sub

        Private Sub BWorker_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BWorker.ProgressChanged
            ' Only percentages up to 100 are forwarded. UserState is always the message string
            ' built in DoWork.
            If e.ProgressPercentage <= 100 Then
                RaiseEvent ExportProgress(e.ProgressPercentage, e.UserState.ToString)
            End If
        End Sub

        Private Sub BWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
            ' On error, ExportComplete is not raised and OpenFile is not called.
            If e.Error IsNot Nothing Then
                RaiseEvent ExportError(e.Error.Message)
                Exit Sub
            End If
            RaiseEvent ExportComplete()
            ' OpenFile runs only after ExportComplete has been raised, and only when no error
            ' occurred.
            Me.OpenFile()
        End Sub

    End Class
End Namespace
