' Stand-in for the Garmin FIT SDK's decoder (Dynastream.Fit; the members the Garmin .fit import
' calls). It decodes no FIT messages: Read throws a FitException, which the import reports as an
' import error, and no dive is read.

Public Enum DecodeMode
    Normal
    InvalidHeader
    DataOnly
End Enum

Public Class FitException
    Inherits Exception

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
End Class

Public Delegate Sub MesgEventHandler(ByVal sender As Object, ByVal e As MesgEventArgs)

Public Class MesgEventArgs
    Inherits EventArgs

    Public mesg As Mesg
End Class

Public Class Decode
    Public Event MesgEvent As MesgEventHandler

    Public ReadOnly Property InvalidDataSize As Boolean
        Get
            Return False
        End Get
    End Property

    Public Function IsFIT(ByVal FitStream As IO.Stream) As Boolean
        Return True
    End Function

    Public Function CheckIntegrity(ByVal FitStream As IO.Stream) As Boolean
        Return True
    End Function

    Public Function Read(ByVal FitStream As IO.Stream) As Boolean
        Return Read(FitStream, DecodeMode.Normal)
    End Function

    Public Function Read(ByVal FitStream As IO.Stream, ByVal Mode As DecodeMode) As Boolean
        Throw New FitException("FIT files cannot be decoded: the FIT SDK is not available in this build.")
    End Function
End Class

Public Class MesgBroadcaster
    Public Event MesgEvent As MesgEventHandler

    Public Sub OnMesg(ByVal sender As Object, ByVal e As MesgEventArgs)
        RaiseEvent MesgEvent(sender, e)
    End Sub
End Class

Public Class Field
    Public Function GetValue() As Object
        Return Nothing
    End Function

    Public Function GetUnits() As String
        Return ""
    End Function
End Class

' A FIT time: seconds since 1989-12-31 00:00 UTC.
Public Class DateTime
    Private ReadOnly m_Seconds As Double

    Public Sub New(ByVal Seconds As Double)
        m_Seconds = Seconds
    End Sub

    Public Function GetDateTime() As Date
        Return New Date(1989, 12, 31, 0, 0, 0, DateTimeKind.Utc).AddSeconds(m_Seconds)
    End Function
End Class

' A decoded message; the stand-in decodes none, so a message has no fields.
Public Class Mesg
    Public Property Num As Integer

    Public Function HasField(ByVal Num As Integer) As Boolean
        Return False
    End Function

    Public Function GetField(ByVal Name As String) As Field
        Return New Field
    End Function

    Public Function GetField(ByVal Num As Integer) As Field
        Return New Field
    End Function

    Public Function GetNumFieldValues(ByVal Name As String) As Integer
        Return 0
    End Function

    Public Function GetFieldValue(ByVal Name As String, ByVal Index As Integer) As Object
        Return Nothing
    End Function

    Public Function TimestampToDateTime(ByVal Timestamp As Object) As DateTime
        Return New DateTime(CDbl(Timestamp))
    End Function
End Class
