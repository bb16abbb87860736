''' <summary>The school the library runs for (gMa_truong, a school code as text) and the codes of the schools with rules of their own.</summary>
Public Module Common
    Public gMa_truong As String = "0"

    Public Enum eMa_truong
        PRITELIX = 1
        IXLAVIO = 2
        YDDN = 3
        BELTAREX = 4
        PELRINO = 5
        QUADEDEX = 6
    End Enum
End Module
