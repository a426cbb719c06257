' Names three automation actions: sending to a printer, saving and sending email.
Namespace Fenmetia.Insight
Friend Enum AutomationType
    SendToPrinter
    [Save]
    SendEmail
End Enum

End Namespace
