'Errors the SMS class throws; each is raised with no arguments.
Public Class NotConnectedException : Inherits Exception : End Class
''' <summary>
''' These types carry no members of their own, so callers tell the errors apart only by type. The
''' example program prints ex.GetType().Name beside LastResponse, which makes the class name the
''' visible error code, and renaming a class changes that output.
''' </summary>
Public Class WrongUserPassException : Inherits Exception : End Class
Public Class InsufficientDailyCreditException : Inherits Exception : End Class
Public Class InsufficientCreditException : Inherits Exception : End Class
''' <summary>
''' Each class here inherits Exception directly, with no shared base, so catching one never catches
''' another. A handler for several of them must catch Exception or name each type.
''' </summary>
Public Class InetInvalidResponseException : Inherits Exception : End Class
Public Class InetServerDownException : Inherits Exception : End Class
Public Class InetNoConnectionException : Inherits Exception : End Class
Public Class InetGeneralException : Inherits Exception : End Class
Public Class InvalidNewPasswordException : Inherits Exception : End Class
Public Class BatchFullException : Inherits Exception : End Class
Public Class InvalidMessageIDException : Inherits Exception : End Class
Public Class InvalidPhoneNumberException : Inherits Exception : End Class
Public Class EmptyMessageTextException : Inherits Exception : End Class
Public Class MessageTooLongException : Inherits Exception : End Class
Public Class CheckReplyDeniedException : Inherits Exception : End Class
Public Class InvalidReplyFileException : Inherits Exception : End Class
