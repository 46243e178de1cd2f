' Holds the identity of a connected Smart computer, filled in by Smart from the handshake and, for
' Galileo models, from dive headers.
Imports System.ComponentModel
Imports Alrevo.Import


Namespace Alrevo.Download
Public Class SmartProperties
  Implements Download.IDiveComputer

  Private m_ComputerName As String
  <Category("Computer Information"), [ReadOnly](True)> _
  Public Property ComputerName() As String
    Get
      Return Me.m_ComputerName
    End Get
    Set(ByVal value As String)
      Me.m_ComputerName = value
    End Set
  End Property

  Private m_SmartType As SmartShared.eSmartType
  <Browsable(False), [ReadOnly](True)> _
  Public Property SmartType() As SmartShared.eSmartType
    Get
      Return Me.m_SmartType
    End Get
    Set(ByVal value As SmartShared.eSmartType)
      Me.m_SmartType = value
    End Set
  End Property

  <Category("Computer Information")> _
  Public ReadOnly Property ComputerID() As Integer
    Get
      ' Returns the numeric value of SmartType, so the ID matches the handshake's model byte.
      Return Me.m_SmartType
    End Get
  End Property

  ''' <summary>
  ''' Set from an unsigned four-byte value converted with CInt in Smart.
  ''' </summary>
  Private m_Serial As Integer
  <Category("Computer Information"), [ReadOnly](True)> _
  Public Property Serial() As Integer
    Get
      Return Me.m_Serial
    End Get
    Set(ByVal value As Integer)
      Me.m_Serial = value
    End Set
  End Property

End Class
End Namespace
