''' <summary>Codes of the grading regulations (rule QuyCheTinChi_CHUNG): the common credit regulation and the partner-programme ones.</summary>
Public Enum eQuyChe
    CHUNG = 1
    TINCHI_885 = 885
    LIENKET_FULLTIME = 101
    LIENKET_LIENTHONG = 102
    LIENKET_VANBANG2 = 103
    LIENKET_QUANTRI = 104
    LIENKET_CAONGNHA0 = 105
    LIENKET_DAIHOCMO = 106
    LIENKET_PRO = 107
    LIENKET_MILAREX = 108
End Enum
