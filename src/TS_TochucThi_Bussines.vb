' Business class whose only state is one private ArrayList field.
Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIO.Connect
Imports TELVILIO.DataAccess

Public Class TS_TochucThi_Bussines
#Region " Fields "
    ''' <summary>
    ''' ArrayList holds items as Object, so reads need a cast.
    ''' </summary>
    Private arrTochucThi As New ArrayList

#End Region
End Class
