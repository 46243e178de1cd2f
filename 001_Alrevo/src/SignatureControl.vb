Imports System.Drawing.Drawing2D
Imports System.ComponentModel


Namespace Alrevo
#Region "Signaturenfeld and Display Code for Signing"


''' <summary>
''' Captures a signature in two forms. Stroke lines are kept for drawing on screen. A flat list of
''' points in 96-dpi units is packed into SigData by StoreSigData.
''' </summary>
Public Class SignatureControl
    Inherits Control

    Private formGraphics As System.Drawing.Graphics
    ''' <summary>
    ''' 1 at 96 dpi and 2 at 192 dpi. Stored coordinates are divided by it so both screens produce
    ''' the same data.
    ''' </summary>
    Private DPIfac As Integer
    Private m_SigOldX As Integer
    Private m_SigOldY As Integer
    Private m_SigMoves As Integer
    Private m_SigCounter As Integer
    Private m_SigArrayX() As Integer
    Private m_SigArrayY() As Integer
    Private m_SigData As String

    Sub New()

        'Variables for GDI
        formGraphics = Me.CreateGraphics()

    End Sub

    ' Store the GDI bitmap
    Private _bmp As Bitmap
    Private _graphics As Graphics
    ' Control size when the memory bitmap was created
    Private _bmpSize As Size
    ' Pen to draw the signature line
    Private _pen As Pen
    ' Lines of the signature
    Private _lines As ArrayList
    ' Store points while signing
    Private _points As ArrayList
    ' Store the last point while signing
    Private _lastPoint As Point
    ' Enabled if capturing coords while signing
    Private _collectPoints As Boolean

    Public Event SignatureUpdate As EventHandler

    ' Drawing a signing to the control (uses the memory bitmap)
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        CreateGdiObjects()
        e.Graphics.DrawImage(_bmp, 0, 0)
    End Sub

    ' Prevent painting the background (uses OnPaint to paint background)
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
    End Sub

    ' Start collecting points to draw lines when the mouse is down and moving
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)

        If (Not _collectPoints) Then
            _collectPoints = True
            _lastPoint.X = e.X / DPIfac
            _lastPoint.Y = e.Y / DPIfac
            _points.Clear()
            _points.Add(_lastPoint)
        End If

        m_SigOldX = e.X / DPIfac
        m_SigOldY = e.Y / DPIfac
        If m_SigMoves < 500 And e.X >= 0 And e.X <= 197 * DPIfac And e.Y >= 0 And e.Y <= 94 * DPIfac Then
            m_SigArrayX(m_SigMoves) = e.X / DPIfac
            ' Adding 128 marks the first point of a stroke. DrawSignature moves there without drawing
            ' a line.
            m_SigArrayY(m_SigMoves) = e.Y / DPIfac + 128
            m_SigMoves = m_SigMoves + 1
        End If

    End Sub

    ' Stop collecting points if the mouse button was released
    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)

        If (_collectPoints) Then
            _collectPoints = False
            ' The user has lifted the pen so store the points in a line
            Dim l As Integer
            Dim lineArray(_points.Count - 1) As Point
            For l = 0 To _points.Count - 1
                Dim currPt As Point = CType(_points(l), Point)
                lineArray(l).X = currPt.X
                lineArray(l).Y = currPt.Y
            Next
            ' Each finished stroke is kept as its own Point array in logical units.
            _lines.Add(lineArray)
            _points.Clear()
            RaiseSignatureUpdateEvent()
        End If

    End Sub

    ' If moving the mouse button and collecting points then store
    ' the current point in the collection and draw a line from
    ' the last point to the current one
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        'Draws on screen
        MyBase.OnMouseMove(e)
        If (_collectPoints) Then
            _points.Add(New Point(e.X / DPIfac, e.Y / DPIfac))
            ' The last point is stored in logical units, so it is scaled back to device pixels to
            ' meet e.X, e.Y.
            _graphics.DrawLine(_pen, _lastPoint.X * DPIfac, _lastPoint.Y * DPIfac, e.X, e.Y)
            _lastPoint.X = e.X / DPIfac
            _lastPoint.Y = e.Y / DPIfac
            Invalidate()
        End If
        'Speichern Koordinaten m_SigArrayX(), m_SigArrayY()
        If e.Button <> 0 And m_SigMoves < 500 And e.X >= 0 And e.X <= 197 * DPIfac And e.Y >= 0 And e.Y <= 94 * DPIfac Then
            m_SigOldX = e.X / DPIfac
            m_SigOldY = e.Y / DPIfac
            m_SigArrayX(m_SigMoves) = e.X / DPIfac
            m_SigArrayY(m_SigMoves) = e.Y / DPIfac
            m_SigMoves = m_SigMoves + 1
        End If

    End Sub

    ' Clear the flat representation (produces coordinates in model space)
    ' and the nested array of points for each line drawn (produces coordinates
    ' in screen space)
    Public Sub Clear()

        Me._lines.Clear()
        'Clear SignatureData / Bitmap
        m_SigMoves = 0
        m_SigData = ""
        InitMemoryBitmap()
        Invalidate()

    End Sub

    ' GDI objects to draw into memory bitmap
    Private Sub CreateGdiObjects()

        If _bmp Is Nothing Then
            InitMemoryBitmap()
        Else
            If (_bmpSize.Width <> Width) Or (_bmpSize.Height <> Height) Then
                'Re-initialize Doublebuffer / Memory Bitmap if User has resized Window
                InitMemoryBitmap()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Below 192 dpi the 96-dpi image and a factor of 1 are used; otherwise the 192-dpi image and 2.
    ''' Reloading the background image also erases any strokes drawn into it.
    ''' </summary>
    Private Sub InitMemoryBitmap()
        ' Bitmap for storing the control's background
        If _graphics IsNot Nothing Then _graphics.Dispose()
        If _bmp IsNot Nothing Then _bmp.Dispose()
        If (formGraphics.DpiX < 192) Then
            _bmp = LoadImage("sign here.png")
            DPIfac = 1
        Else
            _bmp = LoadImage("sign here_vga.png")
            DPIfac = 2
        End If

        _graphics = Graphics.FromImage(_bmp)
        _bmpSize = Me.Size
    End Sub

    Private Sub RaiseSignatureUpdateEvent()
        RaiseEvent SignatureUpdate(Me, EventArgs.Empty)
    End Sub

    ' Get/set the currently collected lines
    Public ReadOnly Property Lines() As ArrayList
        Get
            Return Me._lines
        End Get
    End Property

    ' Get a bit encoded byte array of the signature
    Public ReadOnly Property SignatureBits() As Byte()
        Get
            'Not Used!!!!
            SignatureBits = Nothing
        End Get
    End Property


    Public Sub DrawSignature()

        'Exit if nothing to Draw..
        Dim x As Long
        Dim LastX As Long
        Dim LastY As Long
        Dim myX As Long
        Dim myY As Long

        If (IsNothing(m_SigData) = False) Then
            If (m_SigData <> "") Then

                CreateGdiObjects()

                ' Each point is four hex digits, X then Y. A stroke start at (20, 30) is stored as
                ' "149E", since Y 30 + 128 = 158 = 9E.
                For x = 1 To Len(m_SigData) - 1 Step 4
                    myX = CInt("&H" & (Mid$(m_SigData, x, 2)))
                    myY = CInt("&H" & (Mid$(m_SigData, x + 2, 2)))

                    ' A Y above 127 starts a new stroke, so only the position is taken.
                    If myY > 127 Then
                        LastX = myX
                        LastY = myY - 128
                    Else
                        _graphics.DrawLine(_pen, LastX * DPIfac, LastY * DPIfac, myX * DPIfac, myY * DPIfac)
                        LastX = myX
                        LastY = myY
                    End If

                Next x

                ' Force a redraw of the control
                Invalidate()
            End If
        End If
    End Sub

    'Store m_SigData from Arrays
    Public Sub StoreSigData()
        Dim x As Integer
        Dim ans As Integer
        'Exit if nothing to Store..
        If m_SigMoves > 0 Then
            ' Rebuilt from every point captured since the last Clear. With no points captured,
            ' SigData keeps its previous value.
            m_SigData = ""
            For m_SigCounter = 0 To m_SigMoves - 1
                m_SigData = m_SigData & PadHex(m_SigArrayX(m_SigCounter)) & PadHex(m_SigArrayY(m_SigCounter))
            Next m_SigCounter

        End If
    End Sub

    Private Function PadHex(ByVal InNum As Integer) As String

        ' Keeps the last two hex digits: 9 becomes "09", and values above 255 would lose their
        ' high digit.
        PadHex = Microsoft.VisualBasic.Right("0" & Hex(InNum), 2)

    End Function

    Public Property SigData() As String
        Get
            Return m_SigData
        End Get
        Set(ByVal Value As String)
            m_SigData = Value

        End Set
    End Property

End Class


#End Region
End Namespace
