Imports RenriRel.My

Public Class ImportAldavelTests
    <Fact>
    Public Sub AnAldavelOrderIsWrittenIntoTheCompanyAndTheFileArchived()
        Dim profile = TestProgram.ImportProfile()
        profile.CreateClient = True
        profile.CreateOrderPosAs = Profile.OrderPosFormat.unbekannte_als_manuelle_Position
        Dim xml = "<Auftraege><Auftrag><Auftragsnummer>A-77</Auftragsnummer><Datum>2026-12-01</Datum><Kundennummer></Kundennummer>" &
                  "<Rechnungsadresse><Firma>Muster GmbH</Firma><Name>Muster</Name><Strasse>Weg 1</Strasse><PLZ>12345</PLZ><Ort>Berlin</Ort><Land>DE</Land><Email>m@example.org</Email></Rechnungsadresse>" &
                  "<Position><Artikelnummer>X1</Artikelnummer><Bezeichnung>Schraube</Bezeichnung><Menge>3</Menge><Einzelpreis>1.50</Einzelpreis><Steuer>19</Steuer></Position></Auftrag></Auftraege>"

        Dim page = TestProgram.Import(Main.FileType.AldavelXML, profile, "a.xml", xml, importType:=1)

        Dim log = TestProgram.Log(page)
        Assert.True(lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE AuftragsKennung = 1"), log & String.Join(vbLf, TestProgram.Dialogs))
        Assert.Equal(3.0, CDbl(lc.GetValue("SELECT SUM(Artikel_Menge) FROM FK_AuftragPos")))
        Assert.False(IO.File.Exists(IO.Path.Combine(profile.Importpath, "a.xml")))
        Assert.NotEmpty(IO.Directory.GetFiles(profile.Exportpath, "a.xml", IO.SearchOption.AllDirectories))
    End Sub
End Class
