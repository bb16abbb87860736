Imports TELVILIO.Bussines
Imports TELVILIO.Objects

Public Class KhoanThuTests
    ''' <summary>
    ''' Seeds students 10 to 12 of the 2025 intake and student 13 of 2024, plus fee types 3, 7 and
    ''' 9; fee 3 is the one the intake queries below look at.
    ''' </summary>
    Public Sub New()
        Dim db As New TestDb()
        TestDb.Run("INSERT INTO STU_HoSoSinhVien (ID_sv, Ma_sv, Ho_ten, Nam_nhap_hoc) VALUES (10, 'SV10', 'An', 2025), (11, 'SV11', 'Binh', 2025), (12, 'SV12', 'Chi', 2025), (13, 'SV13', 'Dung', 2024)",
                   "INSERT INTO dmThuChi VALUES (3, 'Le phi nhap hoc', 1), (7, 'Bao hiem', 0), (9, 'Ky tuc xa', 0)")
    End Sub

    ''' <summary>
    ''' Issues one receipt for the student, numbered "BL" plus the id, in school year 2025-2026,
    ''' then one line per pair in khoan: fee id, then amount, so khoan must hold an even count.
    ''' </summary>
    Private Shared Function Thu(ByVal ID_sv As Integer, ByVal Hoc_ky As Integer, ByVal ParamArray khoan() As Double) As Integer
        Dim b As New BienLaiThuKhac_Bussines
        Dim id As Integer = b.BienLaiThuKhac_Insert(New TELVILIOBienLaiThuKhac With {.So_bien_lai = "BL" & ID_sv, .ID_sv = ID_sv, .Ngay_thu = #9/5/2025#, .Hoc_ky = Hoc_ky, .Nam_hoc = "2025-2026"})
        For i As Integer = 0 To khoan.Length - 1 Step 2
            b.BienLaiThuKhacChiTiet_Insert(New TELVILIOBienLaiThuKhacChiTiet With {.ID_bien_lai = id, .ID_thu_chi = CInt(khoan(i)), .So_tien = khoan(i + 1)})
        Next
        Return id
    End Function

    <Fact>
    Public Sub IssuesAReceiptWithItsLines()
        Dim b As New BienLaiThuKhac_Bussines
        Dim id As Integer = b.BienLaiThuKhac_Insert(New TELVILIOBienLaiThuKhac With {.So_bien_lai = "BL01", .ID_sv = 10, .Ngay_thu = #9/5/2025#, .Hoc_ky = 1, .Nam_hoc = "2025-2026", .Nguoi_thu = "Ke toan"})
        Assert.True(id > 0)
        Assert.Equal(1, b.BienLaiThuKhacChiTiet_Insert(New TELVILIOBienLaiThuKhacChiTiet With {.ID_bien_lai = id, .ID_thu_chi = 3, .So_tien = 500000}))
        Assert.Equal(1, b.BienLaiThuKhacChiTiet_Insert(New TELVILIOBienLaiThuKhacChiTiet With {.ID_bien_lai = id, .ID_thu_chi = 7, .So_tien = 680000}))
        Assert.Equal("BL01", TestDb.Rows("SELECT So_bien_lai FROM STU_BienLaiThu WHERE ID_bien_lai = " & id).Rows(0)(0))
        Assert.Equal(1180000.0, TestDb.Rows("SELECT SUM(So_tien) FROM STU_BienLaiThuChiTiet WHERE ID_bien_lai = " & id).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub DeletesAReceiptWithItsLines()
        Dim id As Integer = Thu(10, 1, 3, 500000, 7, 680000)
        Dim other As Integer = Thu(11, 1, 3, 500000)
        ' The count 3 is the receipt row plus its two lines; the other student's receipt and line
        ' stay.
        Assert.Equal(3, New BienLaiThuKhac_Bussines().BienLaiThuKhac_Delete(id))
        Assert.Equal(other.ToString(), Col(TestDb.Rows("SELECT DISTINCT ID_bien_lai FROM STU_BienLaiThuChiTiet"), "ID_bien_lai"))
        Assert.Equal("11", Col(New TongHopKhoanThuNhapTruong_Bussines().TongHop_TungKhoanThu_NhapHoc(1, "2025-2026", 3), "ID_sv"))
    End Sub

    <Fact>
    Public Sub TotalsOneFeePerStudentForASemester()
        Thu(10, 1, 3, 200000, 7, 680000)
        Thu(10, 1, 3, 300000)
        Thu(11, 1, 3, 500000)
        Thu(12, 2, 3, 500000)
        ' Semester 1, fee 3: student 10's two receipts add up to 200000 + 300000 = 500000, fee 7
        ' is ignored, and student 12 is dropped as semester 2.
        Dim dt As DataTable = New TongHopKhoanThuNhapTruong_Bussines().TongHop_TungKhoanThu_NhapHoc(1, "2025-2026", 3)
        Assert.Equal("10,11", Col(dt, "ID_sv"))
        Assert.Equal("500000,500000", Col(dt, "So_tien_thu"))
    End Sub

    <Fact>
    Public Sub ReportsEachStudentsFeesInColumnsWithATotal()
        Thu(10, 1, 3, 200000, 7, 680000)
        Thu(10, 1, 3, 300000)
        Thu(11, 1, 3, 500000)
        Thu(12, 2, 9, 900000)
        ' One column T plus fee id per fee paid in the semester; fee 9 was paid only in semester
        ' 2, so T9 is absent, student 10's total is 200000 + 680000 + 300000 = 1180000, and
        ' student 11 has no fee-7 value.
        Dim dt As DataTable = New TongHopKhoanThuNhapTruong_Bussines().BaoCao_DanhSach_CacKhoanThu_TheoSinHVien(1, "2025-2026")
        Assert.Equal("10,11", Col(dt, "ID_sv"))
        Assert.Equal("500000,500000", Col(dt, "T3"))
        Assert.Equal("680000,", Col(dt, "T7"))
        Assert.False(dt.Columns.Contains("T9"))
        Assert.Equal("1180000,500000", Col(dt, "Tong_tien_thu"))
    End Sub

    <Fact>
    Public Sub ListsTheIntakesStudentsWhoHaveNotPaidTheEnrolmentFee()
        Thu(10, 1, 3, 500000)
        Thu(11, 1, 7, 680000)
        ' Student 10 paid fee 3; 11 paid only fee 7 and 12 paid nothing, so both are listed, while
        ' 13 belongs to the 2024 intake.
        Assert.Equal("11,12", Col(New TongHopKhoanThuNhapTruong_Bussines().DanhSachChuaDongLePhi_NhapHoc(2025), "ID_sv"))
    End Sub
End Class
