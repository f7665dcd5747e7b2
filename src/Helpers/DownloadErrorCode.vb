Namespace Helpers

''' <summary>
''' Status codes set by the program itself rather than by a server. They lie outside the HTTP
''' status range and after the WebExceptionStatus numbers that StatusCode also holds.
''' </summary>
Friend Enum DownloadErrorCode

    InvalidURL = 21

End Enum

End Namespace
