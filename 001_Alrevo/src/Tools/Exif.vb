Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Globalization

Namespace Alrevo.Tools
    ''' <summary>
    ''' Reads the EXIF data of a photo: the date it was taken, the camera and exposure, and the GPS
    ''' position. IsValid is False when the file cannot be read as an image.
    ''' </summary>
    Public Class Exif
        Implements IDisposable

        ''' <summary>
        ''' Stays open until Dispose; Nothing when loading failed.
        ''' </summary>
        Private m_Image As Image

        Public Sub New(FilePath As String)
            Try
                Using Stream As New IO.FileStream(FilePath, IO.FileMode.Open, IO.FileAccess.Read)
                    m_Image = Image.FromStream(Stream, False, False)
                    ' The property items are read here, while the stream is still open.
                    For Each Item As PropertyItem In m_Image.PropertyItems
                        ' The indexer overwrites, so when an ID repeats the last item wins.
                        m_Items(Item.Id) = Item
                    Next
                End Using
            Catch ex As Exception
                ' Any failure, such as a missing file or a non-image, leaves IsValid False;
                ' properties then read as their empty values because lookups find no items.
                m_Image = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Field initialisers run before the constructor body, so this dictionary already exists
        ''' when the constructor fills it.
        ''' </summary>
        Private ReadOnly m_Items As New Dictionary(Of Integer, PropertyItem)

        Public ReadOnly Property IsValid As Boolean
            Get
                Return m_Image IsNot Nothing
            End Get
        End Property

        ''' <summary>The date the photo was taken, or the default Date when it is not recorded.</summary>
        Public ReadOnly Property DateTimeOriginal As Date
            Get
                Dim Value As Date
                ' When the tag is missing or does not match the colon-separated format, Value
                ' keeps the default Date.
                Date.TryParseExact(GetText(&H9003), "yyyy:MM:dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, Value)
                Return Value
            End Get
        End Property

        Public ReadOnly Property GpsLatitude As Double
            Get
                ' A reference of "S" makes the latitude negative.
                Return GetCoordinate(&H2, &H1, "S")
            End Get
        End Property

        Public ReadOnly Property GpsLongitude As Double
            Get
                Return GetCoordinate(&H4, &H3, "W")
            End Get
        End Property

        ''' <summary>Metres above sea level, negative below it.</summary>
        Public ReadOnly Property GpsAltitude As Double
            Get
                Dim Value As Double = GetRational(&H6, 0)
                ' A first reference byte of 1 means below sea level; a missing or empty reference
                ' keeps the value positive.
                Return If(m_Items.ContainsKey(&H5) AndAlso m_Items(&H5).Value.Length > 0 AndAlso m_Items(&H5).Value(0) = 1, -Value, Value)
            End Get
        End Property

        ''' <summary>One line a value that the photo holds.</summary>
        Public Overrides Function ToString() As String
            Return String.Join(vbNewLine, GetLines())
        End Function

        Public Function ToOneLineString() As String
            Return String.Join(", ", GetLines())
        End Function

        Private Function GetLines() As List(Of String)
            Dim Lines As New List(Of String)
            ' Trim drops the joining space when make or model is missing; when both are, no camera
            ' line is added.
            Dim Camera As String = (GetText(&H10F) & " " & GetText(&H110)).Trim
            If Camera <> "" Then Lines.Add(Camera)
            ' Comparing with Nothing tests for the default Date, so a missing date adds no line.
            If DateTimeOriginal <> Nothing Then Lines.Add(DateTimeOriginal.ToString)
            Dim Exposure As Double = GetRational(&H829A, 0)
            ' Times under a second are shown as a reciprocal: 0.004 gives "1/250 s", while 2 gives
            ' "2 s".
            If Exposure > 0 Then Lines.Add(If(Exposure < 1, "1/" & Math.Round(1 / Exposure), Exposure.ToString) & " s")
            Dim FNumber As Double = GetRational(&H829D, 0)
            If FNumber > 0 Then Lines.Add("f/" & Math.Round(FNumber, 1))
            ' The ISO value is the first two bytes, read in the machine's byte order.
            If m_Items.ContainsKey(&H8827) Then Lines.Add("ISO " & BitConverter.ToUInt16(m_Items(&H8827).Value, 0))
            Dim Focal As Double = GetRational(&H920A, 0)
            If Focal > 0 Then Lines.Add(Math.Round(Focal) & " mm")
            ' Coordinates are rounded to six decimals; a position of exactly 0, 0 is left out like
            ' a missing one.
            If GpsLatitude <> 0 OrElse GpsLongitude <> 0 Then Lines.Add(Converter.Format.CommaToPeriod(Math.Round(GpsLatitude, 6)) & ", " & Converter.Format.CommaToPeriod(Math.Round(GpsLongitude, 6)))
            Return Lines
        End Function

        Private Function GetText(ID As Integer) As String
            If Not m_Items.ContainsKey(ID) Then Return ""
            ' The bytes are decoded as ASCII, then trailing NULs and surrounding spaces are
            ' removed.
            Return System.Text.Encoding.ASCII.GetString(m_Items(ID).Value).TrimEnd(ChrW(0)).Trim
        End Function

        Private Function GetRational(ID As Integer, Index As Integer) As Double
            ' Each rational takes 8 bytes, the numerator at Index * 8 and the denominator 4 bytes
            ' later, so Index 2 needs at least 24 bytes or 0 is returned.
            If Not m_Items.ContainsKey(ID) OrElse m_Items(ID).Value.Length < Index * 8 + 8 Then Return 0
            Dim Denominator As UInteger = BitConverter.ToUInt32(m_Items(ID).Value, Index * 8 + 4)
            ' A zero denominator yields 0 rather than a division by zero.
            If Denominator = 0 Then Return 0
            Return BitConverter.ToUInt32(m_Items(ID).Value, Index * 8) / Denominator
        End Function

        ''' <summary>Degrees, minutes and seconds as decimal degrees, negative for the south and the west.</summary>
        Private Function GetCoordinate(ID As Integer, RefID As Integer, NegativeRef As String) As Double
            ' For 52°, 30' and 36" this gives 52 + 0.5 + 0.01 = 52.51.
            Dim Value As Double = GetRational(ID, 0) + GetRational(ID, 1) / 60 + GetRational(ID, 2) / 3600
            ' The reference text must equal NegativeRef exactly for the sign to flip.
            Return If(GetText(RefID) = NegativeRef, -Value, Value)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' After the first call m_Image is Nothing, so another call does nothing; IsValid turns
            ' False, while values read from m_Items are still returned.
            If m_Image IsNot Nothing Then m_Image.Dispose()
            m_Image = Nothing
        End Sub
    End Class
End Namespace
