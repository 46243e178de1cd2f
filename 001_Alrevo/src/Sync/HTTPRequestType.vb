' Request kinds; Get is bracketed because it is a Visual Basic keyword.
Namespace Alrevo.Sync

    Public Enum HTTPRequestType
        [Get]
        Post
        MultipartPost
    End Enum

End Namespace
