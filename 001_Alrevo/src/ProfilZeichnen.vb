' Draws a depth-over-time profile from a single string of fixed-length records into a PictureBox
' paint event. Zeichnen reads the whole profile twice: first to find the greatest depth, which
' scales the vertical axis, and then to draw one line segment per record. Between those passes it
' draws the depth grid and labels, the time grid and labels, and the frame. The plot area is the
' PictureBox client size minus the four margins, with depth increasing downward from the top
' margin. All colours, pen widths, margins and switches are read from the fields at the moment
' Zeichnen runs.
Namespace Alrevo
Public Class ProfilZeichnen

    ''' <summary>
    ''' Concatenated records, each m_Satzlaenge characters long. Characters 1-5 hold the depth in
    ''' hundredths (for example "01234" gives 12.34), and characters 7-10 are flags where "1" marks
    ''' a warning.
    ''' </summary>
    Private m_Gesamtprofil As String = ""          'Profil Diving Log
    ''' <summary>
    ''' Time per record. Zeichnen divides record index times this value by 60 for the time axis, and
    ''' divides by it when choosing the grid step, so it must not be zero.
    ''' </summary>
    Private m_Interval As Integer = 0
    ''' <summary>
    ''' Record length, used to split m_Gesamtprofil and to count the records.
    ''' </summary>
    Private m_Satzlaenge As Integer = 12

    Private m_PictureBox As PictureBox
    Private m_BackColor As Color = Color.White

    ''' <summary>
    ''' The plot rectangle is inset by these margins. Depth labels are right-aligned against RandL,
    ''' and time labels are drawn in the RandU strip below the frame.
    ''' </summary>
    Private m_RandO As Integer = 10                 'Oben
    Private m_RandU As Integer = 20                 'Unten
    Private m_RandL As Integer = 20                 'links
    Private m_RandR As Integer = 10                 'rechts

    Private m_StiftD_Rand As Integer = 2            'Rahmendicke
    Private m_StiftF_Rand As Color = Color.Black    'Rahmenfarbe

    Private m_StiftD_Profil As Integer = 2            'ProfilDicke
    Private m_StiftF_Profil As Color = Color.Blue     'ProfilFarbe
    Private m_StiftF_ProfilW As Color = Color.Red     'ProfilFarbe Warnungen

    Private m_StiftD_Grid As Integer = 1            'GridNetzDicke
    Private m_StiftF_Grid As Color = Color.LightGray   'GridNetzfarbe

    Private m_GridHor As Boolean = True            'horizontale Linien einzeichnen
    Private m_GridVer As Boolean = True            'vertikale Linien einzeichnen

    Private m_SkalaZeit As Boolean = True           'Skala zeichnen
    Private m_SkalaTiefe As Boolean = True          'Skala zeichnen

    Private m_Schriftart As Font = New Font("Arial", 8, FontStyle.Regular)
    Private m_Schriftfarbe As Color = Color.Black
    Private m_Antialiased As Boolean = True


    Public Property Gesamtprofil() As String
        Get
            Return m_Gesamtprofil
        End Get
        Set(Value As String)
            m_Gesamtprofil = Value
        End Set
    End Property
    Public Property Interval() As Integer
        Get
            Return m_Interval
        End Get
        Set(Value As Integer)
            m_Interval = Value
        End Set
    End Property
    Public Property Satzlaenge() As Integer
        Get
            Return m_Satzlaenge
        End Get
        Set(Value As Integer)
            m_Satzlaenge = Value
        End Set
    End Property
    Public Property PictureBox() As PictureBox
        Get
            Return m_PictureBox
        End Get
        Set(Value As PictureBox)
            m_PictureBox = Value
        End Set
    End Property
    Public Property RandO() As Integer
        Get
            Return m_RandO
        End Get
        Set(Value As Integer)
            m_RandO = Value
        End Set
    End Property
    Public Property RandU() As Integer
        Get
            Return m_RandU
        End Get
        Set(Value As Integer)
            m_RandU = Value
        End Set
    End Property
    Public Property RandL() As Integer
        Get
            Return m_RandL
        End Get
        Set(Value As Integer)
            m_RandL = Value
        End Set
    End Property
    Public Property RandR() As Integer
        Get
            Return m_RandR
        End Get
        Set(Value As Integer)
            m_RandR = Value
        End Set
    End Property
    Public Property StiftDickeRand() As Integer
        Get
            Return m_StiftD_Rand
        End Get
        Set(Value As Integer)
            m_StiftD_Rand = Value
        End Set
    End Property
    Public Property StiftFarbeRand() As System.Drawing.Color
        Get
            Return m_StiftF_Rand
        End Get
        Set(Value As Color)
            m_StiftF_Rand = Value
        End Set
    End Property
    Public Property StiftDickeProfil() As Integer
        Get
            Return m_StiftD_Profil
        End Get
        Set(Value As Integer)
            m_StiftD_Profil = Value
        End Set
    End Property
    Public Property StiftFarbeProfil() As System.Drawing.Color
        Get
            Return m_StiftF_Profil
        End Get
        Set(Value As Color)
            m_StiftF_Profil = Value
        End Set
    End Property
    Public Property StiftFarbeProfilW() As System.Drawing.Color
        Get
            Return m_StiftF_ProfilW
        End Get
        Set(Value As Color)
            m_StiftF_ProfilW = Value
        End Set
    End Property


    Public Property StiftDickeGrid() As Integer
        Get
            Return m_StiftD_Grid
        End Get
        Set(Value As Integer)
            m_StiftD_Grid = Value
        End Set
    End Property
    Public Property StiftFarbeGrid() As System.Drawing.Color
        Get
            Return m_StiftF_Grid
        End Get
        Set(Value As Color)
            m_StiftF_Grid = Value
        End Set
    End Property
    Public Property GridHor() As Boolean
        Get
            Return m_GridHor
        End Get
        Set(Value As Boolean)
            m_GridHor = Value
        End Set
    End Property
    Public Property GridVer() As Boolean
        Get
            Return m_GridVer
        End Get
        Set(Value As Boolean)
            m_GridVer = Value
        End Set
    End Property
    Public Property SkalaZeit() As Boolean
        Get
            Return m_SkalaZeit
        End Get
        Set(Value As Boolean)
            m_SkalaZeit = Value
        End Set
    End Property
    Public Property SkalaTiefe() As Boolean
        Get
            Return m_SkalaTiefe
        End Get
        Set(Value As Boolean)
            m_SkalaTiefe = Value
        End Set
    End Property
    Public Property BackColor() As System.Drawing.Color
        Get
            Return m_BackColor
        End Get
        Set(Value As Color)
            m_BackColor = Value
        End Set
    End Property
    Public Property Schriftart() As Font
        Get
            Return m_Schriftart
        End Get
        Set(Value As Font)
            m_Schriftart = Value
        End Set
    End Property
    Public Property Schriftfarbe() As System.Drawing.Color
        Get
            Return m_Schriftfarbe
        End Get
        Set(Value As Color)
            m_Schriftfarbe = Value
        End Set
    End Property
    Public Property Antialiased() As Boolean
        Get
            Return m_Antialiased
        End Get
        Set(Value As Boolean)
            m_Antialiased = Value
        End Set
    End Property

    ''' <summary>
    ''' Renders the profile onto e.Graphics. The size comes from m_PictureBox.ClientSize, so e
    ''' should belong to that same PictureBox. The result is True whenever drawing completes.
    ''' </summary>
    Public Function Zeichnen(e As System.Windows.Forms.PaintEventArgs) As Boolean

        Dim myF1 As Single
        Dim myF2 As Single
        Dim myFLast1 As Single
        Dim myFLast2 As Single
        Dim PicW As Integer
        Dim PicH As Integer

        Dim Bmp As Bitmap
        Dim SchriftBrush As SolidBrush
        Dim StiftRand As Pen
        Dim StiftProfil As Pen

        Dim MaxTiefe As Single
        Dim MaxZeit As Single
        Dim elAnz As Integer
        Dim elArr() As String
        Dim Ele As Long
        Dim x As Long
        Dim RectangleF1 As Rectangle

        Dim GridInc1 As Byte
        Dim GridInc2 As Byte
        Dim GridDist As Single
        Dim Grid As Long

        Dim imConv As New ImperialConvert
        Dim Warning As Boolean = False

        Dim myZeit As Double
        Dim myTiefe As Long

        Dim SuccZeichnen As Boolean
        Dim myBeschriftung As String

        Dim SizeToUse As Size

        SizeToUse = m_PictureBox.ClientSize
        PicW = SizeToUse.Width
        SizeToUse = m_PictureBox.ClientSize
        PicH = SizeToUse.Height
        Bmp = New Bitmap(PicW, PicH)
        SchriftBrush = New SolidBrush(Me.Schriftfarbe)

        ' Record count is the string length divided by the record length. For example, 120
        ' characters at length 12 gives 10 records.
        elAnz = (Len(m_Gesamtprofil) / m_Satzlaenge)
        ' Total time on the axis. For example, 10 records at Interval 30 gives 5.
        MaxZeit = ((elAnz * m_Interval) / 60)

        ' Index 0 is left unused, and records are stored from 1 to elAnz.
        ReDim elArr(0 To elAnz)

        ' Ele is the 1-based start of record x in the string, advanced by one record length each
        ' step.
        Ele = 1
        For x = 1 To elAnz
            elArr(x) = Mid$(m_Gesamtprofil, Ele, m_Satzlaenge)
            ' The first five characters are converted implicitly to a number, so they must be
            ' numeric or the conversion throws.
            myF1 = Math.Round((Mid$(elArr(x), 1, 5) / 100), 2)
            If myF1 > MaxTiefe Then
                MaxTiefe = myF1
            End If

            Ele = (x * m_Satzlaenge) + 1
        Next

        ' Converts only the maximum here. The second pass converts each point the same way, so
        ' both stay on one scale.
        If imConv.UnitFeet = True Then
            MaxTiefe = imConv.impConv(MaxTiefe, ImperialConvert.impConvert.MeterToFeet, 1, False) 'Tiefe Umrechnen in Feet
        End If

        m_PictureBox.BackColor = m_BackColor

        ' Chooses the depth grid spacing from the maximum depth. For example, 32.4 falls in the
        ' 26-55 range and gives lines at 0, 5, 10 ... 30.
        Select Case True
            Case MaxTiefe < 10 : GridInc1 = 1
            Case MaxTiefe >= 10 And MaxTiefe < 26 : GridInc1 = 2
            Case MaxTiefe >= 26 And MaxTiefe < 55 : GridInc1 = 5
            Case MaxTiefe >= 55 : GridInc1 = 10
            Case Else : GridInc1 = 5
        End Select

        For Grid = 0 To MaxTiefe Step GridInc1
            ' Maps the depth value linearly from the top margin (depth 0) to the bottom margin
            ' (MaxTiefe).
            GridDist = m_RandO + (((PicH - m_RandO - m_RandU) * Grid) / MaxTiefe) 'GridLinie Y Position


            ' The strict upper test skips a line exactly at the bottom edge, because the frame
            ' draws that edge.
            If GridDist >= m_RandO And GridDist < PicH - m_RandU Then

                If m_SkalaTiefe = True Then                                 'Skala Tiefe Beschriften
                    ' Right-aligns the label against the left margin and centres it vertically on
                    ' the grid line.
                    RectangleF1.X = m_RandL - e.Graphics.MeasureString(Grid.ToString, m_Schriftart).Width
                    RectangleF1.Y = GridDist - e.Graphics.MeasureString(Grid.ToString, m_Schriftart).Height / 2
                    e.Graphics.DrawString(Grid.ToString, m_Schriftart, SchriftBrush, RectangleF1.X, RectangleF1.Y)
                End If

                If m_GridHor = True Then
                    StiftProfil = New Pen(m_StiftF_Grid, m_StiftD_Grid)
                    e.Graphics.DrawLine(StiftProfil, m_RandL, GridDist, PicW - m_RandR, GridDist)
                    StiftProfil.Dispose()
                End If
            End If
        Next

        ' Same banding for time. This value is in axis units, not records.
        Select Case True
            Case MaxZeit < 15 : GridInc2 = 1
            Case MaxZeit >= 15 And MaxZeit < 30 : GridInc2 = 2
            Case MaxZeit >= 30 And MaxZeit < 70 : GridInc2 = 5
            Case MaxZeit >= 70 : GridInc2 = 10
            Case Else : GridInc2 = 5
        End Select

        ' Converts the time spacing into a record step, at least 1. For example, MaxZeit 40 gives
        ' GridInc2 5, and at Interval 20 this is 5*60/20 = 15 records per line, labelled 0', 5',
        ' 10' and so on.
        For Grid = 0 To elAnz Step Math.Max(1L, CLng((GridInc2 * 60) / m_Interval))
            ' Maps the record index linearly across the plot width, so index elAnz reaches the
            ' right margin.
            GridDist = m_RandL + (((PicW - m_RandL - m_RandR) * Grid) / elAnz)  'GridLinie X Position

            myZeit = (Grid * m_Interval) / 60                                   'Beschriftungen x Achse
            myBeschriftung = myZeit & "'"

            If m_SkalaZeit = True Then                                          'Skala Zeit Beschriften
                ' Shifts the label left by a third of its width so it sits roughly under its line.
                RectangleF1.X = GridDist - e.Graphics.MeasureString(myBeschriftung, m_Schriftart).Width / 3
                RectangleF1.Y = PicH - m_RandU
                e.Graphics.DrawString(myBeschriftung, m_Schriftart, SchriftBrush, RectangleF1.X, RectangleF1.Y)
            End If

            ' Skips index 0 because the frame's left edge already sits there.
            If Grid > 0 And m_GridVer = True Then
                StiftProfil = New Pen(m_StiftF_Grid, m_StiftD_Grid)
                e.Graphics.DrawLine(StiftProfil, GridDist, m_RandO, GridDist, PicH - m_RandU)
                StiftProfil.Dispose()
            End If
        Next

        ' The frame is drawn after the grid so it lies on top of the grid lines.
        StiftRand = New Pen(m_StiftF_Rand, m_StiftD_Rand)                      'Rand zeichnen
        RectangleF1 = New Rectangle(m_RandL, m_RandO, PicW - m_RandL - m_RandR, PicH - m_RandO - m_RandU)
        e.Graphics.DrawRectangle(StiftRand, RectangleF1)
        StiftRand.Dispose()


        Ele = 1
        ' The first segment starts at the top-left of the plot, which is time 0 and depth 0.
        myFLast1 = m_RandL
        myFLast2 = m_RandO
        For x = 1 To elAnz
            elArr(x) = Mid$(m_Gesamtprofil, Ele, m_Satzlaenge)          'Warnung Check
            ' Any of the four flag characters equal to 1 switches this record's segment to the
            ' warning colour.
            If Mid$(elArr(x), 7, 1) = 1 Then Warning = True
            If Mid$(elArr(x), 8, 1) = 1 Then Warning = True
            If Mid$(elArr(x), 9, 1) = 1 Then Warning = True
            If Mid$(elArr(x), 10, 1) = 1 Then Warning = True

            If Warning = True Then
                StiftProfil = New Pen(m_StiftF_ProfilW, m_StiftD_Profil)
            Else
                StiftProfil = New Pen(m_StiftF_Profil, m_StiftD_Profil)
            End If

            ' The x position of the end of segment x, so record x is drawn at x/elAnz of the plot
            ' width.
            myF2 = (m_RandL + (((PicW - m_RandL - m_RandR) * x) / elAnz))

            If imConv.UnitFeet = True Then
                myF1 = (imConv.impConv(Math.Round((Mid$(elArr(x), 1, 5) / 100), 2), ImperialConvert.impConvert.MeterToFeet, 1, False)) 'Tiefe Umrechnen in Feet
                myF1 = m_RandO + ((PicH - m_RandO - m_RandU) * myF1) / MaxTiefe
            Else
                myF1 = Math.Round((Mid$(elArr(x), 1, 5) / 100), 2)
                myF1 = m_RandO + ((PicH - m_RandO - m_RandU) * myF1) / MaxTiefe
            End If

            ' Connects the previous point to this record's point, then keeps this point as the
            ' start of the next segment.
            e.Graphics.DrawLine(StiftProfil, myFLast1, myFLast2, myF2, myF1)
            StiftProfil.Dispose()

            myFLast1 = myF2
            myFLast2 = myF1

            Ele = (x * m_Satzlaenge) + 1
            ' Resets the flag so the warning colour applies only to segments whose own record
            ' carries a flag.
            Warning = False
        Next

        SchriftBrush.Dispose()
        Bmp.Dispose()

        SuccZeichnen = True
        Zeichnen = SuccZeichnen


    End Function
End Class
End Namespace
