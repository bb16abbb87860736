Imports TELVILIO.Bussines
Imports TELVILIO.Objects

Public Class ChiTieuTests
    Public Sub New()
        ' xUnit builds a new instance for every fact, so this TestDb construction runs before each
        ' test, and the row count checked at the end of the first fact assumes the quota table
        ' then holds only that test's inserts.
        Dim db As New TestDb()
    End Sub

    <Fact>
    Public Sub MaintainsMajorQuotas()
        Dim b As New ChiTieuNganh_Bussines
        Dim id As Integer = b.Insert_ChiTieuNganh(New ChiTieuNganh With {.ID_nganh = 4, .Nam_tuyen_sinh = 2026, .Chi_tieu = 120})
        Dim id2 As Integer = b.Insert_ChiTieuNganh(New ChiTieuNganh With {.ID_nganh = 5, .Nam_tuyen_sinh = 2026, .Chi_tieu = 80})
        ' Update and delete return the number of affected rows, so 1 means the row keyed by
        ' ID_chi_tieu was found.
        Assert.Equal(1, b.Update_ChiTieuNganh(New ChiTieuNganh With {.ID_chi_tieu = id, .ID_nganh = 4, .Nam_tuyen_sinh = 2026, .Chi_tieu = 150}))
        Assert.Equal(150, TestDb.Rows("SELECT Chi_tieu FROM TS_ChiTieuNganh WHERE ID_chi_tieu = " & id).Rows(0)(0))
        Assert.Equal(1, b.Delete_ChiTieuNganh(id2))
        ' Deleting the same id a second time is expected to return 0 rather than throw.
        Assert.Equal(0, b.Delete_ChiTieuNganh(id2))
        ' Only the first quota, now 150, should remain.
        Assert.Equal(1, TestDb.Rows("SELECT COUNT(*) FROM TS_ChiTieuNganh").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub MaintainsAdmissionQuotasAndReadsOneBack()
        Dim b As New XacDinhChiTieuTuyenSinh_Bussines
        Dim id As Integer = b.XacDinhChiTieuTuyenSinh_Insert(New TELVILIOXacDinhChiTieuTuyenSinh With {.Nam_tuyen_sinh = 2026, .ID_nganh = 4, .Chi_tieu = 200, .Ghi_chu = "dot 1"})
        Assert.Equal(1, b.XacDinhChiTieuTuyenSinh_Update(New TELVILIOXacDinhChiTieuTuyenSinh With {.Id_chi_tieu = id, .Nam_tuyen_sinh = 2026, .ID_nganh = 4, .Chi_tieu = 220}))
        Dim dt As DataTable = b.XacDinhChiTieuTuyenSinh_Load(id)
        Assert.Equal(220, dt.Rows(0)("Chi_tieu"))
        ' The update object carried no Ghi_chu, so the stored "dot 1" is expected to be
        ' overwritten with an empty string rather than kept.
        Assert.Equal("", dt.Rows(0)("Ghi_chu"))
        Assert.Equal(1, b.XacDinhChiTieuTuyenSinh_Delete(id))
        ' A deleted id loads as an empty table, not Nothing.
        Assert.Equal(0, b.XacDinhChiTieuTuyenSinh_Load(id).Rows.Count)
    End Sub

    <Fact>
    Public Sub ListsAllAdmissionQuotasByYearAndMajor()
        Dim b As New XacDinhChiTieuTuyenSinh_Bussines
        b.XacDinhChiTieuTuyenSinh_Insert(New TELVILIOXacDinhChiTieuTuyenSinh With {.Nam_tuyen_sinh = 2026, .ID_nganh = 5, .Chi_tieu = 90})
        b.XacDinhChiTieuTuyenSinh_Insert(New TELVILIOXacDinhChiTieuTuyenSinh With {.Nam_tuyen_sinh = 2025, .ID_nganh = 7, .Chi_tieu = 60})
        b.XacDinhChiTieuTuyenSinh_Insert(New TELVILIOXacDinhChiTieuTuyenSinh With {.Nam_tuyen_sinh = 2026, .ID_nganh = 4, .Chi_tieu = 200})
        Dim dt As DataTable = b.XacDinhChiTieuTuyenSinh_Load()
        ' The parameterless load is expected to sort by year, then by major: 2025/major 7 gives
        ' 60, then 2026/major 4 gives 200 and 2026/major 5 gives 90, unlike the insertion order
        ' 90,60,200.
        Assert.Equal("60,200,90", String.Join(",", dt.Rows.Cast(Of DataRow)().Select(Function(r) r("Chi_tieu").ToString())))
    End Sub

    <Fact>
    Public Sub MastersQuotasAreKeptApartFromTheOthers()
        Dim ts As New XacDinhChiTieuTuyenSinh_Bussines
        Dim ths As New XacDinhChiTieuTuyenSinhThacSi_Bussines
        Dim id As Integer = ts.XacDinhChiTieuTuyenSinh_Insert(New TELVILIOXacDinhChiTieuTuyenSinh With {.Nam_tuyen_sinh = 2026, .ID_nganh = 4, .Chi_tieu = 200})
        Dim idThs As Integer = ths.XacDinhChiTieuTuyenSinh_Insert(New TELVILIOXacDinhChiTieuTuyenSinh_ThacSi With {.Nam_tuyen_sinh = 2026, .ID_nganh = 4, .Chi_tieu = 30})
        ' The masters class sees only its own row, although a general quota for the same year and
        ' major was inserted just before.
        Assert.Equal(30, ths.XacDinhChiTieuTuyenSinh_Load().Rows(0)("Chi_tieu"))
        Assert.Equal(1, ths.XacDinhChiTieuTuyenSinh_Load().Rows.Count)
        ' Calls on one class with the other class's id are expected to read, update and delete
        ' nothing.
        Assert.Equal(0, ths.XacDinhChiTieuTuyenSinh_Load(id).Rows.Count)
        Assert.Equal(0, ths.XacDinhChiTieuTuyenSinh_Update(New TELVILIOXacDinhChiTieuTuyenSinh_ThacSi With {.Id_chi_tieu = id, .Chi_tieu = 1}))
        Assert.Equal(0, ts.XacDinhChiTieuTuyenSinh_Delete(idThs))
        Assert.Equal(1, ths.XacDinhChiTieuTuyenSinh_Update(New TELVILIOXacDinhChiTieuTuyenSinh_ThacSi With {.Id_chi_tieu = idThs, .Nam_tuyen_sinh = 2026, .ID_nganh = 4, .Chi_tieu = 35}))
        Assert.Equal(35, ths.XacDinhChiTieuTuyenSinh_Load(idThs).Rows(0)("Chi_tieu"))
        Assert.Equal(1, ths.XacDinhChiTieuTuyenSinh_Delete(idThs))
        ' Deleting the masters row leaves the general quota at 200.
        Assert.Equal(200, ts.XacDinhChiTieuTuyenSinh_Load(id).Rows(0)("Chi_tieu"))
    End Sub
End Class
