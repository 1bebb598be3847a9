' Stands in for Limilabs Mail.dll (over MailKit/MimeKit): the spam filter is only constructed by the callers.

Namespace Limilabs.Mail.Tools.Spam

    Public Class BayesianMailFilter
    End Class

End Namespace
