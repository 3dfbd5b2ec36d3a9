Public Class DataLayerTests

    <Fact>
    Public Sub D2_LoadOneValue()
        Using engine As DCEngine = NewEngine()
            Dim cinema As New BusinessObject
            cinema.InitDataPack("tblCinema", "Cinema_strCode", engine)
            Assert.True(cinema.Load("0001"))
            Assert.Equal("LIC-0001", cinema.Pr("Cinema_strLicenceNo"))
        End Using
    End Sub

End Class
