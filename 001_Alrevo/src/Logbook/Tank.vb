' Models one gas supply of a logged dive. It holds the mix as O2 and He percentages, optional
' cylinder data as nullable values, and per-dive figures. Shared classifier and formatting
' functions work on raw O2/He values, and the instance methods forward to them. Volume and
' pressure text is converted according to the UnitCuft and UnitPsi flags. Shared helpers query the
' Tank table through Common.LogDB to pick the next TankID and SortOrd for a log entry. Equality
' and ordering use the ID alone.
Namespace Alrevo.Logbook
Public Class Tank
    Implements IComparable, IEquatable(Of Tank)

#Region " Declarations "
    Private m_ID As Integer
    Private m_Name As String = ""
    Private m_Description As String = ""
    ''' <summary>
    ''' The defaults of 21 and 0 describe air, so a Tank built without gas values classifies and
    ''' prints as "Air".
    ''' </summary>
    Private m_O2 As Single = 21.0
    Private m_He As Single = 0
    Private m_Active As Boolean = False

    ''' <summary>
    ''' Nullable fields separate "not recorded" from zero; the display methods return empty text
    ''' when the value they need is Nothing.
    ''' </summary>
    Private m_Tanktype As Integer?
    Private m_Tanksize As Double?
    ''' <summary>
    ''' When set, the stored tank size counts twice in every GetTanksize overload.
    ''' </summary>
    Private m_DblTank As Boolean
    Private m_Rebreather As Boolean
    Private m_PresS As Double?
    Private m_PresE As Double?
    Private m_PresW As Double?
    Private m_MinPPO2 As Double?
    Private m_MaxPPO2 As Double?

    Private m_Divetime As Double
    Private m_DepthAvg As Double
    Private m_SAC As Double
    Private _ScrubberTime As Double

#End Region

#Region " Constructor "
    Sub New()
    End Sub

    Sub New(pID As Integer)
        m_ID = pID
    End Sub

    Sub New(pID As Integer, pName As String)
        m_ID = pID
        m_Name = pName
    End Sub

    Sub New(pID As Integer, pName As String, pO2 As Single)
        m_ID = pID
        m_Name = pName
        m_O2 = pO2
    End Sub

    Sub New(pID As Integer, pName As String, pO2 As Single, pHe As Single)
        m_ID = pID
        m_Name = pName
        m_O2 = pO2
        m_He = pHe
    End Sub

#End Region

#Region " Properties "
    Public Property ID As Integer
        Get
            Return m_ID
        End Get
        Set(value As Integer)
            m_ID = value
        End Set
    End Property

    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            m_Name = value
        End Set
    End Property

    Public Property Description As String
        Get
            Return m_Description
        End Get
        Set(value As String)
            m_Description = value
        End Set
    End Property

    Public Property O2 As Single
        Get
            Return m_O2
        End Get
        Set(value As Single)
            m_O2 = value
        End Set
    End Property

    Public Property He As Single
        Get
            Return m_He
        End Get
        Set(value As Single)
            m_He = value
        End Set
    End Property

    Public Property Active As Boolean
        Get
            Return m_Active
        End Get
        Set(value As Boolean)
            m_Active = value
        End Set
    End Property

    Public Property Tanktype As Integer?
        Get
            Return m_Tanktype
        End Get
        Set(value As Integer?)
            m_Tanktype = value
        End Set
    End Property

    Public Property Tanksize As Double?
        Get
            Return m_Tanksize
        End Get
        Set(value As Double?)
            m_Tanksize = value
        End Set
    End Property

    Public Property DblTank As Boolean
        Set(value As Boolean)
            m_DblTank = value
        End Set
        Get
            Return m_DblTank
        End Get
    End Property

    Public Property Rebreather As Boolean
        Set(value As Boolean)
            m_Rebreather = value
        End Set
        Get
            Return m_Rebreather
        End Get
    End Property

    Public Property PresS As Double?
        Get
            Return m_PresS
        End Get
        Set(value As Double?)
            m_PresS = value
        End Set
    End Property

    Public Property PresE As Double?
        Get
            Return m_PresE
        End Get
        Set(value As Double?)
            m_PresE = value
        End Set
    End Property

    Public Property PresW As Double?
        Get
            Return m_PresW
        End Get
        Set(value As Double?)
            m_PresW = value
        End Set
    End Property

    Public Property MinPPO2 As Double?
        Get
            Return m_MinPPO2
        End Get
        Set(value As Double?)
            m_MinPPO2 = value
        End Set
    End Property

    Public Property MaxPPO2 As Double?
        Get
            Return m_MaxPPO2
        End Get
        Set(value As Double?)
            m_MaxPPO2 = value
        End Set
    End Property

    Public Property Divetime As Double
        Get
            Return m_Divetime
        End Get
        Set(value As Double)
            m_Divetime = value
        End Set
    End Property

    Public Property DepthAvg As Double
        Get
            Return m_DepthAvg
        End Get
        Set(value As Double)
            m_DepthAvg = value
        End Set
    End Property

    Public Property [SAC] As Double
        Get
            Return m_SAC
        End Get
        Set(value As Double)
            m_SAC = value
        End Set
    End Property

    Public Property ScrubberTime As Double
        Get
            Return _ScrubberTime
        End Get
        Set(value As Double)
            _ScrubberTime = value
        End Set
    End Property

#End Region

#Region " Methods, ect. "
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        If TypeOf (obj) Is Tank Then
            Dim Temp As Tank = CType(obj, Tank)
            ' Sorts by ID, so tanks keep the order of their IDs, not of their names or gases.
            Return m_ID.CompareTo(Temp.m_ID)
        Else
            Throw New ArgumentException("Object is not a Tank")
        End If
    End Function

    ''' <summary>
    ''' Two tanks with the same ID are equal even when their gases differ; Nothing is never equal.
    ''' </summary>
    Public Overloads Function Equals(other As Tank) As Boolean Implements IEquatable(Of Tank).Equals
        If other Is Nothing Then Return False
        If Me.m_ID = other.ID Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        ' A Nothing argument goes to Object.Equals, which yields False for an existing instance.
        If obj Is Nothing Then Return MyBase.Equals(obj)

        If Not TypeOf obj Is Tank Then
            Return False
        Else
            Return Equals(DirectCast(obj, Tank))
        End If
    End Function

    Public Shared Operator =(Tank1 As Tank, Tank2 As Tank) As Boolean
        ' Handling Nothing first allows Nothing = Nothing to be True without dereferencing.
        If Tank1 Is Nothing Then Return Tank2 Is Nothing
        Return Tank1.Equals(Tank2)
    End Operator

    Public Shared Operator <>(Tank1 As Tank, Tank2 As Tank) As Boolean
        If Tank1 Is Nothing Then Return Tank2 IsNot Nothing
        Return Not Tank1.Equals(Tank2)
    End Operator

    Public Overrides Function ToString() As String
        ' In VB, Nothing compares equal to "", so a Nothing name also falls back to the gas
        ' description.
        If m_Name <> "" Then
            Return m_Name
        Else
            Return Me.ToGasString
        End If
    End Function

    Public Function IsOxygen() As Boolean
        Return Tank.IsOxygen(O2)
    End Function

    ''' <summary>
    ''' This is an exact comparison: 99.9 is not oxygen.
    ''' </summary>
    Public Shared Function IsOxygen(O2 As Double) As Boolean
        If O2 = 100 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function IsAir() As Boolean
        Return Tank.IsAir(Me.O2, Me.He)
    End Function

    ''' <summary>
    ''' Only an exact 21/0 counts as air; 21.5/0 is nitrox.
    ''' </summary>
    Public Shared Function IsAir(O2 As Double, He As Double) As Boolean
        If O2 = 21 AndAlso He = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function IsNitrox() As Boolean
        Return Tank.IsNitrox(O2, He)
    End Function

    ''' <summary>
    ''' O2 must be strictly between 21 and 100 with no helium. 32/0 is nitrox, while 18/0 fits none
    ''' of air, nitrox, oxygen or trimix.
    ''' </summary>
    Public Shared Function IsNitrox(O2 As Double, He As Double) As Boolean
        If O2 > 21 AndAlso O2 < 100 AndAlso He = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function IsTrimix() As Boolean
        Return Tank.IsTrimix(O2, He)
    End Function

    ''' <summary>
    ''' Any helium counts, whatever the O2 value. The checks are independent and can overlap, e.g.
    ''' 100/10 passes both IsOxygen and IsTrimix.
    ''' </summary>
    Public Shared Function IsTrimix(O2 As Double, He As Double) As Boolean
        If He > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function IsInvalid() As Boolean
        Return Tank.IsInvalid(O2, He)
    End Function

    Public Shared Function IsInvalid(O2 As Double, He As Double) As Boolean
        If O2 = 0 AndAlso He = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function ToGasString() As String
        Return Tank.ToGasString(m_O2, m_He)
    End Function

    ''' <summary>
    ''' Branch order decides overlaps: 100/10 prints "Oxygen" because O2 = 100 is tested first.
    ''' Mixes matching no earlier branch, such as 18/0, print as "Trimix 18/0". Math.Round uses
    ''' banker's rounding, so 32.5 shows as "Nitrox 32".
    ''' </summary>
    Public Shared Function ToGasString(O2 As Double, He As Double) As String
        If O2 = 100 Then
            Return "Oxygen"
        ElseIf O2 = 21 AndAlso He = 0 Then
            Return "Air"
        ElseIf O2 > 21 AndAlso O2 < 100 AndAlso He = 0 Then
            Return $"Nitrox {Math.Round(O2).ToString}"
        ElseIf O2 = 0 AndAlso He = 0 Then
            Return lngDLL.LoadText(11092)
        Else
            Return $"Trimix {Math.Round(O2)}/{Math.Round(He)}"
        End If
    End Function

    Public Function ToShortGasString() As String
        Return Tank.ToShortGasString(m_O2, m_He)
    End Function

    ''' <summary>
    ''' Uses the same branch order as ToGasString, with short labels; 0/0 gives "---" instead of
    ''' localized text.
    ''' </summary>
    Public Shared Function ToShortGasString(O2 As Double, He As Double) As String
        If O2 = 100 Then
            Return $"O2"
        ElseIf O2 = 21 AndAlso He = 0 Then
            Return "Air"
        ElseIf O2 > 21 AndAlso O2 < 100 AndAlso He = 0 Then
            Return $"EAN {Math.Round(O2).ToString}"
        ElseIf O2 = 0 AndAlso He = 0 Then
            Return $"---"
        Else
            Return $"TMX {Math.Round(O2)}/{Math.Round(He)}"
        End If
    End Function

    Public Function ToNumericGasString() As String
        Return Tank.ToNumericGasString(m_O2, m_He)
    End Function

    ''' <summary>
    ''' Returns a bare number for 21–100 without helium: 32/0 gives "32" and 100/0 gives "100".
    ''' Everything else gets both parts, e.g. 18/0 gives "18/0" and 21/35 gives "21/35".
    ''' </summary>
    Public Shared Function ToNumericGasString(O2 As Double, He As Double) As String
        If O2 >= 21 AndAlso O2 <= 100 AndAlso He = 0 Then
            Return $"{Math.Round(O2).ToString}"
        Else
            Return $"{Math.Round(O2)}/{Math.Round(He)}"
        End If
    End Function

    Public Function ToLongTankString() As String
        Dim Size As String = ""
        If m_Tanksize IsNot Nothing Then
            Dim d As Double
            ' In cubic-feet mode the volume is converted with the working pressure when it is
            ' known; otherwise the one-argument ToCuFt is used. The value is rounded to one
            ' decimal.
            If UnitCuft AndAlso m_PresW IsNot Nothing Then
                d = Math.Round(Alrevo.Calculations.Units.ToCuFt(Logbook.Tank.GetTanksize(m_Tanksize, m_DblTank), m_PresW.Value), 1)
            ElseIf UnitCuft AndAlso m_PresW Is Nothing Then
                d = Math.Round(Alrevo.Calculations.Units.ToCuFt(Logbook.Tank.GetTanksize(m_Tanksize, m_DblTank)), 1)
            Else
                d = Math.Round(Logbook.Tank.GetTanksize(m_Tanksize, m_DblTank), 1)
            End If

            ' The trailing space separates the type name appended next; Trim at the end removes it
            ' when no type follows.
            Size = Size & d.ToString & " " & Alrevo.Calculations.Units.GetVolumeString(UnitCuft) & " "
        End If
        ' A negative type index is treated like a missing one and adds nothing.
        If m_Tanktype IsNot Nothing AndAlso m_Tanktype >= 0 Then
            Size &= Collections.GetTankTypeList(m_Tanktype.Value)
        End If
        ' The working-pressure suffix appears only in cubic-feet mode, and only when a size or
        ' type was already written.
        If UnitCuft AndAlso m_PresW IsNot Nothing AndAlso Size <> "" Then
            Size &= $" @{ToPresWString()}"
        End If
        If Size <> "" Then
            Return ToGasString() & " (" & Size.Trim & ")"
        Else
            Return ToGasString()
        End If
    End Function

    Public Function ToTanktypeString() As String
        If m_Tanktype IsNot Nothing AndAlso m_Tanktype >= 0 Then
            Return Collections.GetTankTypeList(m_Tanktype.Value)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Uses the same volume selection as ToLongTankString, but returns just "value unit", or ""
    ''' when no size is stored.
    ''' </summary>
    Public Function ToTanksizeString() As String
        If m_Tanksize IsNot Nothing Then
            Dim d As Double
            If UnitCuft AndAlso m_PresW IsNot Nothing Then
                d = Math.Round(Alrevo.Calculations.Units.ToCuFt(Logbook.Tank.GetTanksize(m_Tanksize, m_DblTank), m_PresW.Value), 1)
            ElseIf UnitCuft AndAlso m_PresW Is Nothing Then
                d = Math.Round(Alrevo.Calculations.Units.ToCuFt(Logbook.Tank.GetTanksize(m_Tanksize, m_DblTank)), 1)
            Else
                d = Math.Round(Logbook.Tank.GetTanksize(m_Tanksize, m_DblTank), 1)
            End If

            Return d.ToString & " " & Alrevo.Calculations.Units.GetVolumeString(UnitCuft)
        Else
            Return ""
        End If
    End Function

    Public Function ToPresWString() As String
        If m_PresW IsNot Nothing Then
            ' The stored value is shown unconverted when UnitPsi is off, so storage is in the
            ' non-psi unit and ToPSI converts it for display. Values are rounded to whole numbers.
            If UnitPsi Then
                Return $"{Math.Round(Alrevo.Calculations.Units.ToPSI(m_PresW.Value))} {Alrevo.Calculations.Units.GetPressureString(UnitPsi)}"
            Else
                Return $"{Math.Round(m_PresW.Value)} {Alrevo.Calculations.Units.GetPressureString(UnitPsi)}"
            End If
        Else
            Return ""
        End If
    End Function

    Public Function ToConsumptionString() As String
        ' Text appears only when both pressures exist and the start is higher than the end. Equal
        ' or reversed readings give "".
        If m_PresS IsNot Nothing AndAlso m_PresE IsNot Nothing AndAlso m_PresS > m_PresE Then
            If UnitPsi Then
                Return $"{Math.Round(Alrevo.Calculations.Units.ToPSI(m_PresS.Value))} - {Math.Round(Alrevo.Calculations.Units.ToPSI(m_PresE.Value))} {Alrevo.Calculations.Units.GetPressureString(UnitPsi)}"
            Else
                Return $"{Math.Round(m_PresS.Value)} - {Math.Round(m_PresE.Value)} {Alrevo.Calculations.Units.GetPressureString(UnitPsi)}"
            End If
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns the lowest free TankID from 1 to 9 for the log entry, so gaps get reused: with IDs
    ''' 1, 2 and 4 present it returns 3. If 1–9 are all taken, the loop ends at n = 10 and the
    ''' result is the highest existing ID plus 1.
    ''' </summary>
    Public Shared Function GetNextID(LogID As Integer) As Integer
        Dim n As Integer = 1
        Dim S As String

        Do
            S = String.Format("SELECT COUNT(TankID) AS NextID FROM Tank WHERE LogID={0} AND TankID={1}", LogID, n)

            If CType(Common.LogDB.SQLScalar(S, -1), Integer) = 0 Then
                Return n
            Else
                n += 1
            End If
        Loop While n <= 9

        ' IIf(IsNull(Max…)) turns the Max of a log with no tanks into 0, so the result there is 1.
        S = "SELECT (IIf(IsNull(Max([TankID])),0,Max([TankID]))+1) AS NextID FROM Tank WHERE LogID=" & LogID
        Return CType(Common.LogDB.SQLScalar(S, -1), Integer)
    End Function

    Public Shared Function GetNextSortOrd(LogID As Integer) As Integer
        Dim S As String

        ' Gives the next sort position after the highest one for this log entry, or 1 when it has
        ' no tanks.
        S = "SELECT (IIf(IsNull(Max([SortOrd])),0,Max([SortOrd]))+1) AS NextID FROM Tank WHERE LogID=" & LogID
        Return CType(Common.LogDB.SQLScalar(S, -1), Integer)
    End Function

    ''' <summary>
    ''' A twin set doubles the size, so 12 becomes 24. Without a stored size the result is 0, not
    ''' Nothing.
    ''' </summary>
    Public Function GetTanksize() As Double
        If m_Tanksize IsNot Nothing Then
            If m_DblTank Then
                Return (m_Tanksize * 2).Value
            Else
                Return m_Tanksize.Value
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Converts loosely typed values, such as database fields, through the Format helpers and then
    ''' applies the doubling rule below.
    ''' </summary>
    Public Shared Function GetTanksize(Tanksize As Object, DoubleTank As Object) As Single
        Return GetTanksize(Alrevo.Converter.Format.ToNumericSng(Tanksize), Alrevo.Converter.Format.ToBoolean(DoubleTank))
    End Function

    Public Shared Function GetTanksize(Tanksize As Single, DoubleTank As Boolean) As Single
        If DoubleTank Then
            Return Tanksize * 2
        Else
            Return Tanksize
        End If
    End Function

    ''' <summary>
    ''' Returns the pressure drop in stored units, e.g. 200 − 50 = 150. It returns 0 when either
    ''' reading is missing or the pressure did not fall.
    ''' </summary>
    Public Function GetConsumption() As Double
        If m_PresS IsNot Nothing AndAlso m_PresE IsNot Nothing AndAlso m_PresS > m_PresE Then
            Return (m_PresS - m_PresE).Value
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Relies on enum order: every value declared from SCR through PSCR counts, so
    ''' reordering or inserting members changes the result.
    ''' </summary>
    Public Shared Function IsRebreather(ByVal SupplyType As eSupplyType) As Boolean
        If SupplyType >= eSupplyType.SCR AndAlso SupplyType <= eSupplyType.PSCR Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Only these three supply types count as open circuit; every other value returns False.
    ''' </summary>
    Public Shared Function IsOC(ByVal SupplyType As eSupplyType) As Boolean
        If SupplyType = eSupplyType.OC OrElse
           SupplyType = eSupplyType.Sidemount OrElse
           SupplyType = eSupplyType.Bailout Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region
End Class
End Namespace
