Imports TELVILIO.DataAccess
Imports TELVILIO.Objects

''' <summary>
''' Pass-through to ThongKeSinhVienIelts_DataAccess for yearly language-test statistics. It holds no
''' state, and each call creates its own data-access object.
''' </summary>
Public Class ThongKeSinhVienIelts_Bussines

    ''' <summary>
    ''' The constructor is empty because the class keeps no fields to set up.
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' The integer result is returned unchanged from the data-access insert, and the object is
    ''' passed on without checks.
    ''' </summary>
    Public Function ThongKeSinhVienIelts_Insert(obj As TELVILIOThongKeSinhVienIelts) As Integer
        Try
            Dim dao = New ThongKeSinhVienIelts_DataAccess()
            Return dao.ThongKeSinhVienIelts_Insert(obj)
        Catch ex As Exception
            ' Any exception from creating or calling the data-access object goes to the caller as
            ' the same object, unwrapped, so this layer handles no errors.
            Throw (ex)
        End Try
    End Function

    Public Function ThongKeSinhVienIelts_Update(obj As TELVILIOThongKeSinhVienIelts) As Integer
        Try
            Dim dao = New ThongKeSinhVienIelts_DataAccess()
            Return dao.ThongKeSinhVienIelts_Update(obj)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' The ID is forwarded as given; zero or negative values are not rejected here.
    ''' </summary>
    Public Function ThongKeSinhVienIelts_Delete(ID As Integer) As Integer
        Try
            Dim dao = New ThongKeSinhVienIelts_DataAccess()
            Return dao.ThongKeSinhVienIelts_Delete(ID)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' Filters by year. ThongKeSinhVienDatIelts below takes no filter at all.
    ''' </summary>
    Public Function ThongKeSinhVienIelts_Load(Nam As Integer) As DataTable
        Try
            Dim dao = New ThongKeSinhVienIelts_DataAccess()
            ' The year goes through unchanged, with no range check at this layer.
            Return dao.ThongKeSinhVienIelts_Load(Nam)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function
    Public Function ThongKeSinhVienDatIelts() As DataTable
        Try
            Dim dao = New ThongKeSinhVienIelts_DataAccess()
            ' The table is returned exactly as the data-access object produces it.
            Return dao.ThongKeSinhVienDatIelts()
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

End Class
