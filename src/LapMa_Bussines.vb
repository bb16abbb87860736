''' <summary>Code generation; the grading engine only holds an instance.</summary>
Public Class LapMa_Bussines
End Class
