Imports TELVILIO.Bussines

Public Class KiemTraDaoVanTests
    ''' <summary>
    ''' Opening tag put before each matched run of title words; the run is closed with &lt;/a&gt;.
    ''' </summary>
    Private Const Mo As String = "<a style='background-color: yellow'>"

    Private Shared Function DeTai(ByVal ParamArray ten() As String) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("Ten_de_tai", GetType(String))
        For Each t As String In ten
            dt.Rows.Add(t)
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Flattens a result row into title|So_tu|Phan_tram|Length so one string comparison checks all
    ''' four.
    ''' </summary>
    Private Shared Function Dong(ByVal r As DataRow) As String
        Return r("Ten_de_tai") & "|" & r("So_tu") & "|" & r("Phan_tram") & "|" & r("Length")
    End Function

    <Fact>
    Public Sub HighlightsRunsOfTitleWordsFoundInTheTextAndScoresEachTitle()
        ' The text has seven words, its trailing full stop not counted, so Length is 7; four
        ' matched words give 4/7 = 57.1, shown as 57, and two give 2/7 = 28.6, shown as 29.
        Dim dt = New KiemTraDaoVan_Bussines().KiemTraDaoVan("He thong quan ly ky tuc xa.", 2, DeTai("Xay dung he thong quan ly", "Quan ly thu vien", "Ung dung di dong"), "", "")
        Assert.Equal("Xay dung " & Mo & "he thong quan ly</a>|4|57|7", Dong(dt.Rows(0)))
        Assert.Equal(Mo & "Quan ly</a> thu vien|2|29|7", Dong(dt.Rows(1)))
        Assert.Equal("Ung dung di dong|0|0|7", Dong(dt.Rows(2)))
        ' unrelated words listed with spaces are left out without moving the highlight
        Assert.Equal("Xay dung " & Mo & "he thong quan ly</a>|4|57|7", Dong(New KiemTraDaoVan_Bussines().KiemTraDaoVan("He thong quan ly ky tuc xa", 2, DeTai("Xay dung he thong quan ly"), "", "xay, dung").Rows(0)))
        ' a run of single words ending the title
        Assert.Equal("He thong " & Mo & "quan ly</a>|2|100|2", Dong(New KiemTraDaoVan_Bussines().KiemTraDaoVan("quan ly", 1, DeTai("He thong quan ly"), "", "").Rows(0)))
    End Sub

    <Fact>
    Public Sub WithRelatedWordsOnlyTitlesHoldingOneAreChecked()
        ' With related word "thong", only titles containing it are scored, so "Quan ly thu vien"
        ' comes back at 0 although "quan ly" occurs in the text.
        Dim dt = New KiemTraDaoVan_Bussines().KiemTraDaoVan("He thong quan ly ky tuc xa", 2, DeTai("Xay dung he thong quan ly", "Quan ly thu vien"), "thong", "")
        Assert.Equal("4", dt.Rows(0)("So_tu"))
        Assert.Equal("Quan ly thu vien|0|0|7", Dong(dt.Rows(1)))
        ' related words in capitals and after a space
        Assert.Equal("4", New KiemTraDaoVan_Bussines().KiemTraDaoVan("He thong quan ly ky tuc xa", 2, DeTai("Xay dung he thong quan ly"), "vien, Thong", "").Rows(0)("So_tu"))
    End Sub

    <Fact>
    Public Sub AdjacentRunsShareOneHighlightAndThePercentStopsAt100()
        ' Two adjacent runs form one highlight; 4 matched words over a 2-word text would be 200%,
        ' reported as 100.
        Dim dt = New KiemTraDaoVan_Bussines().KiemTraDaoVan("he thong", 2, DeTai("He thong he thong"), "", "")
        Assert.Equal(Mo & "He thong he thong</a>|4|100|2", Dong(dt.Rows(0)))
    End Sub
End Class
