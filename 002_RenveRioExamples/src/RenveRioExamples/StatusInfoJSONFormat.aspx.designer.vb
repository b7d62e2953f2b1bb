Option Strict On
Option Explicit On


Namespace RenveRioExamples
Partial Public Class StatusInfoJSONFormat
End Class
End Namespace
