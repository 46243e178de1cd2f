' Holds one marker placed on a dive profile: its text, comments, an optional thumbnail, a type,
' and the dive time at which it sits. Constructors set text and comments to empty strings rather
' than Nothing, and the type to Undefined unless one is passed. Divetime stays 0 except in the
' four-argument constructor. GetProfileIndex maps Divetime to a position in a profile sampled at a
' fixed interval, and ToString returns the text so the bookmark shows its label wherever it is
' displayed as an object.
Imports Alrevo.Logbook
Imports System
Namespace Alrevo.Logbook
''' <summary> Class for a bookmark on the profile </summary>
''' <remarks></remarks>
Public Class Bookmark

    ' Define internal variables
    Private _ID As Integer
    Private _Divetime As Integer
    Private _Bookmark As String
    Private _Comments As String
    Private _Thumbnail As Photo
    Private _BookmarkType As eBookmarkType

    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
        End Set
    End Property

    Public Property Divetime As Integer
        Get
            Return _Divetime
        End Get
        Set(value As Integer)
            _Divetime = value
        End Set
    End Property

    Public Property BookmarkText As String
        Get
            Return _Bookmark
        End Get
        Set(value As String)
            _Bookmark = value
        End Set
    End Property

    Public Property Comments As String
        Get
            Return _Comments
        End Get
        Set(value As String)
            _Comments = value
        End Set
    End Property

    Public Property Thumbnail As Photo
        Get
            Return _Thumbnail
        End Get
        Set(value As Photo)
            _Thumbnail = value
        End Set
    End Property

    Public Property BookmarkType As eBookmarkType
        Get
            Return _BookmarkType
        End Get
        Set(value As eBookmarkType)
            _BookmarkType = value
        End Set
    End Property

    Public Enum eBookmarkType
        Undefined
        GasSwitch
        Bookmark
        Photo
    End Enum

    ' Create constructors
    Public Sub New()
        BookmarkText = ""
        Comments = ""
        BookmarkType = eBookmarkType.Undefined
    End Sub

    Public Sub New(ByVal pBookmark As String)
        BookmarkText = pBookmark
        Comments = ""
        BookmarkType = eBookmarkType.Undefined
    End Sub

    Public Sub New(ByVal pBookmark As String, ByVal pBookmarkType As eBookmarkType)
        BookmarkText = pBookmark
        Comments = ""
        BookmarkType = pBookmarkType
    End Sub

    ''' <summary>
    ''' Only constructor that sets Divetime; the others leave it 0, which GetProfileIndex maps to
    ''' index 0.
    ''' </summary>
    Public Sub New(ByVal pBookmark As String, ByVal pBookmarkType As eBookmarkType, ByVal pDivetime As Integer)
        BookmarkText = pBookmark
        Comments = ""
        Divetime = pDivetime
        BookmarkType = pBookmarkType
    End Sub

    ''' <summary> Get the profile index of bookmark </summary>
    Public Function GetProfileIndex(ByVal Interval As Integer) As Integer
        ' An interval of zero or less is treated as 1, which avoids dividing by zero; with
        ' interval 1 the index equals Divetime.
        If Interval < 1 Then Interval = 1
        ' The Double quotient is rounded to the nearest integer, with halves going to the even
        ' neighbour, not truncated: Divetime 95 with interval 10 gives 9.5 and index 10, while 85
        ' gives 8.5 and index 8.
        GetProfileIndex = CType(Divetime / Interval, Integer)
    End Function

    ''' <summary> Return a string representing the bookmark </summary>
    Public Overrides Function ToString() As String
        Return BookmarkText
    End Function

End Class
End Namespace
