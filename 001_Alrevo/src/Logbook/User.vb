' Declares an empty User class with no members or behavior.
Namespace Alrevo.Logbook
Public Class User

End Class
End Namespace
