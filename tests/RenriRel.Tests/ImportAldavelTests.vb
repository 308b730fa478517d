Imports RenriRel.My

Public Class ImportAldavelTests
    ''' <summary>
    ''' One order A-77 with an empty customer number and a single position of three units of article
    ''' X1.
    ''' </summary>
    Const Xml = "<Auftraege><Auftrag><Auftragsnummer>A-77</Auftragsnummer><Datum>2026-12-01</Datum><Kundennummer></Kundennummer>" &
                "<Rechnungsadresse><Firma>Muster GmbH</Firma><Name>Muster</Name><Strasse>Weg 1</Strasse><PLZ>12345</PLZ><Ort>Berlin</Ort><Land>DE</Land><Email>m@example.org</Email></Rechnungsadresse>" &
                "<Position><Artikelnummer>X1</Artikelnummer><Bezeichnung>Schraube</Bezeichnung><Menge>3</Menge><Einzelpreis>1.50</Einzelpreis><Steuer>19</Steuer></Position></Auftrag></Auftraege>"

    ''' <summary>
    ''' CreateClient lets the empty customer number yield a new customer, and unknown articles such
    ''' as X1 become manual positions.
    ''' </summary>
    Private Shared Function NewProfile() As Profile
        Dim profile = TestProgram.ImportProfile()
        profile.CreateClient = True
        profile.CreateOrderPosAs = Profile.OrderPosFormat.unbekannte_als_manuelle_Position
        Return profile
    End Function

    <Fact>
    Public Sub AnAldavelOrderIsWrittenIntoTheCompanyAndTheFileArchived()
        Dim profile = NewProfile()

        ' importType 1 is the document type the order should carry, checked below as
        ' AuftragsKennung = 1.
        Dim page = TestProgram.Import(Main.FileType.AldavelXML, profile, "a.xml", Xml, importType:=1)

        Dim log = TestProgram.Log(page)
        ' The import log and every dialog shown are attached as the failure message.
        Assert.True(lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE AuftragsKennung = 1"), log & String.Join(vbLf, TestProgram.Dialogs))
        Assert.Equal(3.0, CDbl(lc.GetValue("SELECT SUM(Artikel_Menge) FROM FK_AuftragPos")))
        ' The file leaves the import folder and turns up somewhere below the export folder.
        Assert.False(IO.File.Exists(IO.Path.Combine(profile.Importpath, "a.xml")))
        Assert.NotEmpty(IO.Directory.GetFiles(profile.Exportpath, "a.xml", IO.SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub AFileWhoseNameCarriesADateikennungIsImportedWithItsProfileAndDocumentTypeTheNextWithTheUsersAndTheRunEndsWithTheUsers()
        Dim other = NewProfile()
        Dim profile = NewProfile()
        ' Both profiles share one import folder, so a single run sees all three files.
        other.Importpath = profile.Importpath
        Serializer.SerializeProfile(other, Serializer.ProfilePath & "\lieferung.xml", GetType(Profile))
        Dim globalPath = Serializer.ProfilePath & "\" & CInt(Main.FileType.AldavelXML)
        ' The global profile, stored under the file type's number, holds one rule: files whose
        ' name starts with LS_ use lieferung.xml and document type 2.
        Serializer.SerializeProfile(New ProfileGlobal With {.Profilwechsel = {New ProfileGlobal.Profil With {.Dateikennung = "LS_", .Profildatei = "lieferung.xml", .Auftragsart = 2}}}, globalPath, GetType(ProfileGlobal))
        Try
            Dim page = TestProgram.Import(Main.FileType.AldavelXML, profile, "LS_1.xml", Xml, importType:=3, prepare:=
                Sub()
                    IO.File.WriteAllText(profile.Importpath & "z.xml", Xml)
                    IO.File.WriteAllText(profile.Importpath & "zz_LS_2.xml", "<") ' unreadable: ends the run under its rule's profile
                End Sub)

            ' After the last file the run is back on the user's company and document type 3.
            Assert.Equal(profile.LexwareDatabase, lc.Company)
            Assert.Equal(3, CInt(page.cmbImportType.SelectedItem("Kennung")))
            Assert.True(lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE AuftragsKennung = 3"))
            ' LS_1.xml went into the other profile's company, so the check switches there.
            lc.Company = other.LexwareDatabase : lc.ConnectToCompany()
            Assert.True(lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE AuftragsKennung = 2"))
        Finally
            ' Removing the global profile keeps its rule from reaching the other tests.
            IO.File.Delete(globalPath)
        End Try
    End Sub
End Class
