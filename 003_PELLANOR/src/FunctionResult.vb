''' <summary>
''' How a background job ended (the invoice, cash and web journals, factoring, reminders and the
''' direct-debit file): nothing to do, done, done with warnings or notices to show, refused,
''' failed or cancelled. The callers choose their e-mail and message from it.
''' </summary>
Public Enum Result
    None
    OK
    OKWithMessage
    Success
    SuccessWithNotifications
    SuccessWithWarnings
    WithWarnings
    Warning
    Failure
    Cancel
    Ignore
    Yes
    Information
End Enum

''' <summary>
''' The outcome of a job and the text for the user, handed back by the job or through a
''' BackgroundWorker's e.Result.
''' </summary>
Public Class FunctionResult
    Public Sub New(result As Result, Optional message As String = "")
        Me.Result = result
        Me.Message = message
    End Sub

    Public ReadOnly Property Result As Result
    Public ReadOnly Property Message As String
End Class
