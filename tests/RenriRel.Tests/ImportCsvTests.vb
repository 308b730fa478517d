Imports RenriRel.My

Public Class ImportCsvTests
    ''' <summary>
    ''' A profile reading one order position per row: number;company;name;city;email;item;name;qty;price.
    ''' </summary>
    Private Shared Function CsvProfile() As Profile
        Dim p = TestProgram.ImportProfile()
        With p
            .csvType = Profile.csvTypelist.semikolongetrennt : .TableFormat = Profile.tblFormat.AuftragProExcelZeile : .ImportStartZeile = 2
            .CreateClient = True : .CreateOrderPosAs = Profile.OrderPosFormat.unbekannte_als_manuelle_Position : .Standardsteuer = 19
            .OrderNumberChk = True : .OrderNumberIdx = 0 : .AdresseFirma = True : .AdresseFirmaIdx = 1 : .AdresseName = True : .AdresseNameIdx = 2
            .AdresseOrt = True : .AdresseOrtIdx = 3 : .AdresseEmail = True : .AdresseEmailIdx = 4
            .OrderItemNoChk = True : .OrderItemNoIdx = 5 : .ItemBezeichnungChk = True : .ItemBezeichnungIdx = 6
            .OrderItemQtyChk = True : .OrderItemQtyIdx = 7 : .ItemEinzelpreisChk = True : .ItemEinzelpreisIdx = 8
        End With
        Return p
    End Function

    Private Const Head = "Nr;Firma;Name;Ort;Mail;Art;Bez;Menge;Preis" & vbLf

    <Fact>
    Public Sub ACsvOrderWithoutExcelBecomesADocument()
        Dim profile = CsvProfile()
        Dim page = TestProgram.Import(Main.FileType.csvOhneExcelImport, profile, "o.csv", Head & "7;Muster GmbH;Max Muster;Berlin;m@example.org;X1;Schraube;3;1,50" & vbLf & "7;Muster GmbH;Max Muster;Berlin;m@example.org;X2;Mutter;2;0,50" & vbLf, importType:=1)

        Dim log = TestProgram.Log(page)
        IO.File.WriteAllText("/tmp/timp1-log.txt", log & vbLf & "DIALOGS:" & String.Join(vbLf, TestProgram.Dialogs))
        Assert.True(lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE AuftragsKennung = 1"), log & String.Join(vbLf, TestProgram.Dialogs))
        Assert.Equal(5.0, CDbl(lc.GetValue("SELECT SUM(Artikel_Menge) FROM FK_AuftragPos")))
        Assert.True(lc.CheckExistance("SELECT * FROM FK_Kunde WHERE Anschrift_Firma = 'Muster GmbH'"))
    End Sub
End Class
