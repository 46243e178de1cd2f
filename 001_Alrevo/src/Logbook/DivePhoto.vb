' Holds one dive photo record (ID, file path, description) that sorts by ID through IComparable.
' No image is held in memory; the Photo property loads the file from the stored path each time it
' is read.
Option Explicit On
Option Strict On

Imports System.IO

Namespace Alrevo.Logbook

Public Class DivePhoto
    Implements IComparable

    Private m_ID As Integer
    Private m_Path As String = ""
    Private m_Description As String = ""

    Public Property ID() As Integer
        Get
            ID = m_ID
        End Get
        Set(ByVal Value As Integer)
            m_ID = Value
        End Set
    End Property

    Public Property Path() As String
        Get
            Path = m_Path
        End Get
        Set(ByVal Value As String)
            m_Path = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Description = m_Description
        End Get
        Set(ByVal Value As String)
            m_Description = Value
        End Set
    End Property

    ''' <summary>
    ''' Every read opens the file again and returns a separate Bitmap, which the caller should
    ''' dispose. If no file exists at m_Path, it returns Nothing.
    ''' </summary>
    Public ReadOnly Property Photo() As System.Drawing.Bitmap
        Get
            Photo = Nothing
            If File.Exists(m_Path) Then Photo = New System.Drawing.Bitmap(m_Path)
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Sub New(ByVal pID As Integer, ByVal pPath As String, ByVal pDescription As String)
        m_ID = pID
        m_Path = pPath
        m_Description = pDescription
    End Sub

    ''' <summary>
    ''' Only IDs are compared, so two photos with equal IDs sort as equal. Nothing, or any object
    ''' that is not a DivePhoto, throws ArgumentException.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        If TypeOf obj Is DivePhoto Then
            Dim t As DivePhoto
            t = CType(obj, DivePhoto)
            Return m_ID.CompareTo(t.m_ID)
        Else
            Throw New ArgumentException("Object is not a DivePhoto")
        End If
    End Function


    ''' <summary>
    ''' Returning the path means controls that display items by ToString show the file path.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return m_Path
    End Function


End Class
End Namespace
