''' <summary>
''' Declares a class with an empty body and no members of its own.
''' </summary>
Public Class OnePageMultipleQuestionsPagesListViewControl

End Class
