-- Stand-in for the Lexware company database (SQL Anywhere): the tables and columns that RenriRel's
-- SQL uses, for SQLite, followed by the smallest seed the program reads before its own rows exist.
-- Text compares case-insensitively (COLLATE NOCASE); a NULL written to a flag becomes its default 0.
CREATE TABLE "BH_Kontenplan" (
  "bAnzeigen" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bBebucht" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bDatevAutomatik" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bNegativ" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "datErstellt" TIMESTAMP,
  "datGeaendert" TIMESTAMP,
  "dftParamDM" DOUBLE,
  "dftParamEUR" DOUBLE,
  "lAktiva" INTEGER,
  "lBankverbindung" INTEGER,
  "lBwa1" INTEGER,
  "lBwa2" INTEGER,
  "lBwa3" INTEGER,
  "lBwa4" INTEGER,
  "lBwa5" INTEGER,
  "lDebitorKreditor" INTEGER,
  "lEU" INTEGER,
  "lGuV" INTEGER,
  "lNr" INTEGER,
  "lParam" INTEGER,
  "lPassiva" INTEGER,
  "szBezeichnung" VARCHAR(255) COLLATE NOCASE,
  "szUserErstellt" VARCHAR(255) COLLATE NOCASE,
  "szUserGeaendert" VARCHAR(255) COLLATE NOCASE,
  "ulKategorie" INTEGER,
  "ulKontoart" INTEGER
);
CREATE TABLE "BH_STEUERAUTOMATIK" (
  "datGueltigAb" TIMESTAMP,
  "lKonto" INTEGER,
  "lSteuer" INTEGER
);
CREATE TABLE "BH_STEUERSCHLUESSEL" (
  "dftProzent" DOUBLE,
  "lKonto" INTEGER,
  "lNr" INTEGER,
  "szKurz" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "FK_Anschrift" (
  "Anschrift_Anrede" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Ansprech" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Email" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Email2" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Fax" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Firma" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_HausNr" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Land" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_MobilTel" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Name" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Ort" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Plz" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Strasse" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Tel1" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Tel2" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Tel3" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Vorname" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Web" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Zusatz" VARCHAR(255) COLLATE NOCASE,
  "lAnschriftArt" INTEGER,
  "lID" INTEGER,
  "Liefer_Versand" INTEGER,
  "LieferantenNr_beim_Kunden" VARCHAR(255) COLLATE NOCASE,
  "lKundeID" INTEGER
);
CREATE TABLE "FK_Artikel" (
  "ArtikelNr" VARCHAR(255) COLLATE NOCASE,
  "Beschreibung" VARCHAR(255) COLLATE NOCASE,
  "Bezeichnung" VARCHAR(255) COLLATE NOCASE,
  "bMengenstaffel" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bPreise_Brutto" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bStatus_lager" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bStatus_WebShop" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "Einheit" VARCHAR(255) COLLATE NOCASE,
  "fGesperrt" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "fSerienChargenNr" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "Gewicht" DOUBLE,
  "Lagerort" VARCHAR(255) COLLATE NOCASE,
  "Matchcode" VARCHAR(255) COLLATE NOCASE,
  "Menge_bestand" DOUBLE,
  "Menge_bestellt" DOUBLE,
  "Menge_minbestand" DOUBLE,
  "SheetNr" INTEGER,
  "System_created" TIMESTAMP,
  "System_created_user" VARCHAR(255) COLLATE NOCASE,
  "System_updated" TIMESTAMP,
  "System_updated_user" VARCHAR(255) COLLATE NOCASE,
  "szHauptbarcode" VARCHAR(255) COLLATE NOCASE,
  "szKurzbezeichnung" VARCHAR(255) COLLATE NOCASE,
  "szUserdefined1" VARCHAR(255) COLLATE NOCASE,
  "szUserdefined2" VARCHAR(255) COLLATE NOCASE,
  "szUserdefined3" VARCHAR(255) COLLATE NOCASE,
  "szUserdefined4" VARCHAR(255) COLLATE NOCASE,
  "szUserdefined5" VARCHAR(255) COLLATE NOCASE,
  "szUserdefined6" VARCHAR(255) COLLATE NOCASE,
  "Vk_Preisfaktor" DOUBLE,
  "WarengrpNr" INTEGER
);
CREATE TABLE "FK_ArtikelBestandOptionen" (
  "Lagerort" VARCHAR(255) COLLATE NOCASE,
  "lArtikelId" INTEGER,
  "lId" INTEGER,
  "lLagerId" INTEGER,
  "Mindestbestand" DOUBLE,
  "System_created" TIMESTAMP,
  "System_created_user" VARCHAR(255) COLLATE NOCASE,
  "System_updated" TIMESTAMP,
  "System_updated_user" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "FK_ArtikelBezugsQ" (
  "ArtikelNr" VARCHAR(255) COLLATE NOCASE,
  "bDatanormArtikel" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "BestellNr" VARCHAR(255) COLLATE NOCASE,
  "Bezeichnung" VARCHAR(255) COLLATE NOCASE,
  "dftEk_Preisfaktor" DOUBLE,
  "Ek_preis_eur" DOUBLE,
  "lDatanormKatalog" INTEGER,
  "lDatanormOptionen" INTEGER,
  "LieferantenNr" VARCHAR(255) COLLATE NOCASE,
  "LieferPrio" INTEGER,
  "System_created" TIMESTAMP,
  "System_created_user" VARCHAR(255) COLLATE NOCASE,
  "System_updated" TIMESTAMP,
  "System_updated_user" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "FK_Artikelreservierung" (
  "dftGeliefertMenge" DOUBLE,
  "dftResMenge" DOUBLE,
  "fAbgeschlossen" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "lArtikelID" INTEGER,
  "lID" INTEGER,
  "lLagerId" INTEGER,
  "lType" INTEGER,
  "szUser" VARCHAR(255) COLLATE NOCASE,
  "szVorgang" VARCHAR(255) COLLATE NOCASE,
  "tsAktion" TIMESTAMP,
  "tsResBis" TIMESTAMP
);
CREATE TABLE "FK_Artikel_Produktgruppe" (
  "ArtikelID" INTEGER,
  "Produktgruppe-ID" INTEGER
);
CREATE TABLE "FK_Artikel_WEB" (
  "ArtikelID" INTEGER,
  "ArtikelNr" VARCHAR(255) COLLATE NOCASE,
  "SteuersatzID" INTEGER
);
CREATE TABLE "FK_Auftrag" (
  "Anschrift_Anrede" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Ansprech" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Email" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Fax" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Firma" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_HausNr" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Land" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Name" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Ort" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Plz" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Strasse" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Tel1" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Tel2" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Vorname" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Zusatz" VARCHAR(255) COLLATE NOCASE,
  "AuftragsKennung" INTEGER,
  "AuftragsNr" VARCHAR(255) COLLATE NOCASE,
  "Bearbeiter" VARCHAR(255) COLLATE NOCASE,
  "BestellNr" VARCHAR(255) COLLATE NOCASE,
  "bFixFaellig" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bIsCustomerPrivateEU" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bIstOneStopShop" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bKonditionen_ist_brutto" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bKonditionen_keine_ust" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bKontierungUmkehr_13b" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bSelbstkostenkomplett" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bStatus_bezahlt" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bStatus_exportiert" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bStatus_festgeschrieben" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bStatus_gebucht" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bStatus_gedruckt" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bStatus_geliefert" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bStatus_gemailt" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bStatus_lagergebucht" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bStatus_obsolet" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bStatus_storniert" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bStatus_weitergefuehrt" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "Datum_erfassung" TIMESTAMP,
  "dftSummen_Gegeben" DOUBLE,
  "dftSummen_Gewicht" DOUBLE,
  "dftSummen_Selbstkosten" DOUBLE,
  "Konditionen_Lieferart" VARCHAR(255) COLLATE NOCASE,
  "Konditionen_PreisgrpNr" INTEGER,
  "Konditionen_Rabatt" DOUBLE,
  "Konditionen_Rabatt_Proz" DOUBLE,
  "Konditionen_Skonto_Proz" DOUBLE,
  "Konditionen_Skonto_Tage" INTEGER,
  "Konditionen_Skonto_Text" VARCHAR(255) COLLATE NOCASE,
  "Konditionen_Skonto_Text_Rechng" VARCHAR(255) COLLATE NOCASE,
  "Konditionen_Waehrung" INTEGER,
  "Konditionen_Zahlungsart" INTEGER,
  "Konditionen_Zahlungsbedingung" VARCHAR(255) COLLATE NOCASE,
  "Konditionen_Ziel_Tage" INTEGER,
  "Kontierung_EG_ID_Nr" VARCHAR(255) COLLATE NOCASE,
  "Kontierung_Forderungskonto" INTEGER,
  "Kostenstelle" INTEGER,
  "Kostentraeger" INTEGER,
  "KundenMatchcode" VARCHAR(255) COLLATE NOCASE,
  "KundenNr" VARCHAR(255) COLLATE NOCASE,
  "lAbschlagRgnOrderUp" INTEGER,
  "lAnschriftID" INTEGER,
  "lBranchenID" INTEGER,
  "lHerkunft" INTEGER,
  "LieferantenNr" VARCHAR(255) COLLATE NOCASE,
  "lKontierungFrage_13b" INTEGER,
  "lKundengruppenID" INTEGER,
  "lProvEmpfaengerID" INTEGER,
  "lProvEmpfaengerVersionID" INTEGER,
  "lSammelRgnOrderUp" INTEGER,
  "lStatusNotiz" INTEGER,
  "lVertreterID" INTEGER,
  "ProjektNr" VARCHAR(255) COLLATE NOCASE,
  "SheetNr" INTEGER,
  "Summen_abschlag_brutto" DOUBLE,
  "Summen_abschlag_erhalten" DOUBLE,
  "Summen_abschlag_forderung" DOUBLE,
  "Summen_abschlag_netto" DOUBLE,
  "Summen_brutto_haupt" DOUBLE,
  "Summen_brutto_neben" DOUBLE,
  "Summen_gesamt" DOUBLE,
  "Summen_netto_haupt" DOUBLE,
  "Summen_netto_neben" DOUBLE,
  "Summen_roherloes" DOUBLE,
  "Summen_roherloesEK" DOUBLE,
  "Summen_roherloesVK" DOUBLE,
  "Summen_ust_gesamt" DOUBLE,
  "System_created" TIMESTAMP,
  "System_created_user" VARCHAR(255) COLLATE NOCASE,
  "System_updated" TIMESTAMP,
  "System_updated_user" VARCHAR(255) COLLATE NOCASE,
  "szOneStopShopCountryCode" VARCHAR(255) COLLATE NOCASE,
  "szUserdefined1" VARCHAR(255) COLLATE NOCASE,
  "szUserdefined2" VARCHAR(255) COLLATE NOCASE,
  "szUserdefined3" VARCHAR(255) COLLATE NOCASE,
  "szUserdefined4" VARCHAR(255) COLLATE NOCASE,
  "szUserdefined5" VARCHAR(255) COLLATE NOCASE,
  "szUserdefined6" VARCHAR(255) COLLATE NOCASE,
  "Texte_Fusstext" VARCHAR(255) COLLATE NOCASE,
  "Texte_Kopftext" VARCHAR(255) COLLATE NOCASE,
  "tsLieferTermin" TIMESTAMP,
  "Version" INTEGER,
  "Verweis_weiter_aus_nr" INTEGER,
  "Verweis_weiter_in_nr" INTEGER,
  "VorgangNr" INTEGER
);
CREATE TABLE "FK_AuftragNotizKontakt" (
  "lAuftragID" INTEGER,
  "lID" INTEGER,
  "lKontaktID" INTEGER
);
CREATE TABLE "FK_AuftragPos" (
  "Artikel_Bezeichnung" VARCHAR(255) COLLATE NOCASE,
  "Artikel_Einheit" VARCHAR(255) COLLATE NOCASE,
  "Artikel_kg_Einheit" DOUBLE,
  "Artikel_Matchcode" VARCHAR(255) COLLATE NOCASE,
  "Artikel_Menge" DOUBLE,
  "Artikel_Preisfaktor" DOUBLE,
  "ArtikelNr" VARCHAR(255) COLLATE NOCASE,
  "AuftragsKennung" INTEGER,
  "AuftragsNr" VARCHAR(255) COLLATE NOCASE,
  "bMitAuftragsrabatt" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "dftArtikel_Selbstkosten" DOUBLE,
  "dftArtikelpreisBrutto" DOUBLE,
  "dftArtikelpreisNetto" DOUBLE,
  "ErloesKonto" INTEGER,
  "fPreisManuell" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "fRabattWarnung" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "fReserviert" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "fSerienChargenNr" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "lArtikelID" INTEGER,
  "lArtikelReservierungID" INTEGER,
  "LfdNr" INTEGER,
  "lLagerId" INTEGER,
  "LNr" INTEGER,
  "lPreisArt" INTEGER,
  "lPreisID" INTEGER,
  "lStdLeistungID" INTEGER,
  "lVerweis_LNrAB" INTEGER,
  "OneStopShopKategorieId" INTEGER,
  "OneStopShopSteuergruppeId" INTEGER,
  "PosNr" INTEGER,
  "PosText" VARCHAR(255) COLLATE NOCASE,
  "PosTyp" INTEGER,
  "Saldo_Menge_geliefert" DOUBLE,
  "Summen_brutto" DOUBLE,
  "Summen_brutto_nach_Aufrab" DOUBLE,
  "Summen_netto" DOUBLE,
  "Summen_netto_nach_Aufrab" DOUBLE,
  "Summen_preis" DOUBLE,
  "Summen_rabatt" DOUBLE,
  "Summen_rabatt_proz" DOUBLE,
  "Summen_ust_gesamt" DOUBLE,
  "Summen_ust_nach_Aufrab" DOUBLE,
  "Summen_ust_proz" DOUBLE,
  "System_created" TIMESTAMP,
  "System_created_user" VARCHAR(255) COLLATE NOCASE,
  "System_updated" TIMESTAMP,
  "System_updated_user" VARCHAR(255) COLLATE NOCASE,
  "szArtikel_Barcode" VARCHAR(255) COLLATE NOCASE,
  "szArtikel_Kurzbezeichnung" VARCHAR(255) COLLATE NOCASE,
  "szPosNr" VARCHAR(255) COLLATE NOCASE,
  "tsLieferRueckstand" TIMESTAMP,
  "Version" INTEGER,
  "WarengrpNr" INTEGER
);
CREATE TABLE "FK_AuftragsVorgaben" (
  "lKennung" INTEGER,
  "lKopf" INTEGER,
  "lWerbung" INTEGER
);
CREATE TABLE "FK_Barcode" (
  "lArtikelID" INTEGER,
  "szBarcode" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "FK_Bearbeiter" (
  "BearbeiterNr" INTEGER,
  "Text" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "FK_Branchen" (
  "lID" INTEGER,
  "szBezeichnung" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "FK_Config" (
  "lState" INTEGER,
  "szName" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "FK_Dokument" (
  "lID" INTEGER,
  "System_created" TIMESTAMP,
  "System_created_user" VARCHAR(255) COLLATE NOCASE,
  "System_updated" TIMESTAMP,
  "System_updated_user" VARCHAR(255) COLLATE NOCASE,
  "szDokumentDateiPfad" VARCHAR(255) COLLATE NOCASE,
  "tsLastUpdate" TIMESTAMP
);
CREATE TABLE "FK_Einheiten" (
  "EinheitenNr" INTEGER,
  "System_created" TIMESTAMP,
  "System_created_user" VARCHAR(255) COLLATE NOCASE,
  "System_updated" TIMESTAMP,
  "System_updated_user" VARCHAR(255) COLLATE NOCASE,
  "Text" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "FK_Firma" (
  "bBrutto" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bLagerbuchungBeiGu" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bLagerbuchungBeiRE" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bOneStopShopVerwenden" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bStaffelpreise" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "lID_Firma" INTEGER,
  "lNK_Menge" INTEGER,
  "lNK_Preis" INTEGER
);
CREATE TABLE "FK_KalkStammdaten" (
  "lCalcType" INTEGER,
  "lID" INTEGER,
  "szCalcXML" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "FK_Kontakt" (
  "lArt" INTEGER,
  "lID" INTEGER,
  "lKennung" INTEGER,
  "lTextID" INTEGER,
  "System_created" TIMESTAMP,
  "System_created_user" VARCHAR(255) COLLATE NOCASE,
  "System_updated" TIMESTAMP,
  "System_updated_user" VARCHAR(255) COLLATE NOCASE,
  "szBemerkung" VARCHAR(255) COLLATE NOCASE,
  "tsKontakt" TIMESTAMP
);
CREATE TABLE "FK_KontaktDokument" (
  "lDokumentID" INTEGER,
  "lID" INTEGER,
  "lKontaktID" INTEGER
);
CREATE TABLE "FK_Kunde" (
  "Anschrift_Anrede" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Ansprech" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_EMail" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Email2" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Fax" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Firma" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_HausNr" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Land" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_MobilTel" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Name" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Ort" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Plz" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Strasse" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Tel1" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Tel2" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Tel3" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Vorname" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Web" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Zusatz" VARCHAR(255) COLLATE NOCASE,
  "Bank_Blz" VARCHAR(255) COLLATE NOCASE,
  "Bank_Institut" VARCHAR(255) COLLATE NOCASE,
  "Bank_KontoNr" VARCHAR(255) COLLATE NOCASE,
  "bBank_Einzugserm" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "Bemerkung" VARCHAR(255) COLLATE NOCASE,
  "bInaktiv" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bInteressent" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bIsPrivateEU" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bKonditionen_Mahnen" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bKontierung_Umsaetze_Steuerbar" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bKontoNameAbweichend" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "fUseElectronicInvoice" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "Konditionen_PreisgrpNr" INTEGER,
  "Konditionen_Rabatt_Proz" DOUBLE,
  "Konditionen_Waehrung" INTEGER,
  "Konditionen_Zahlungsart" INTEGER,
  "Konditionen_Zahlungsbedingung" VARCHAR(255) COLLATE NOCASE,
  "Kontierung_DebitorenNr" INTEGER,
  "Kontierung_EG_ID_Nr" VARCHAR(255) COLLATE NOCASE,
  "Kostenstelle" INTEGER,
  "Kostentraeger" INTEGER,
  "Kreditkarte_Gueltig_Bis" TIMESTAMP,
  "Kreditkarte_Institut" VARCHAR(255) COLLATE NOCASE,
  "Kreditkarte_KartenNr" VARCHAR(255) COLLATE NOCASE,
  "KundenNr" VARCHAR(255) COLLATE NOCASE,
  "lBranchenID" INTEGER,
  "Liefer_Anrede" VARCHAR(255) COLLATE NOCASE,
  "Liefer_Ansprech" VARCHAR(255) COLLATE NOCASE,
  "Liefer_EMail" VARCHAR(255) COLLATE NOCASE,
  "Liefer_Email2" VARCHAR(255) COLLATE NOCASE,
  "Liefer_Fax" VARCHAR(255) COLLATE NOCASE,
  "Liefer_Firma" VARCHAR(255) COLLATE NOCASE,
  "Liefer_HausNr" VARCHAR(255) COLLATE NOCASE,
  "Liefer_Land" VARCHAR(255) COLLATE NOCASE,
  "Liefer_MobilTel" VARCHAR(255) COLLATE NOCASE,
  "Liefer_Name" VARCHAR(255) COLLATE NOCASE,
  "Liefer_Ort" VARCHAR(255) COLLATE NOCASE,
  "Liefer_Plz" VARCHAR(255) COLLATE NOCASE,
  "Liefer_Strasse" VARCHAR(255) COLLATE NOCASE,
  "Liefer_Tel1" VARCHAR(255) COLLATE NOCASE,
  "Liefer_Tel2" VARCHAR(255) COLLATE NOCASE,
  "Liefer_Tel3" VARCHAR(255) COLLATE NOCASE,
  "Liefer_Versand" INTEGER,
  "Liefer_Vorname" VARCHAR(255) COLLATE NOCASE,
  "Liefer_Web" VARCHAR(255) COLLATE NOCASE,
  "Liefer_Zusatz" VARCHAR(255) COLLATE NOCASE,
  "lKontierungFrage_13b" INTEGER,
  "lKundengruppenID" INTEGER,
  "lProvEmpfaengerVorschlagID" INTEGER,
  "lVertreterID" INTEGER,
  "Matchcode" VARCHAR(255) COLLATE NOCASE,
  "RA_LieferantenNr_beim_Kunden" VARCHAR(255) COLLATE NOCASE,
  "RA_LieferVersand" INTEGER,
  "SheetNr" INTEGER PRIMARY KEY,
  "System_created" TIMESTAMP,
  "System_created_user" VARCHAR(255) COLLATE NOCASE,
  "System_updated" TIMESTAMP,
  "System_updated_user" VARCHAR(255) COLLATE NOCASE,
  "szBIC" VARCHAR(255) COLLATE NOCASE,
  "szIBAN" VARCHAR(255) COLLATE NOCASE,
  "szKontoNameAbweichend" VARCHAR(255) COLLATE NOCASE,
  "szOneStopShopCountryCode" VARCHAR(255) COLLATE NOCASE,
  "szUserdefined1" VARCHAR(255) COLLATE NOCASE,
  "szUserdefined2" VARCHAR(255) COLLATE NOCASE,
  "szUserdefined3" VARCHAR(255) COLLATE NOCASE,
  "szUserdefined4" VARCHAR(255) COLLATE NOCASE,
  "szUserdefined5" VARCHAR(255) COLLATE NOCASE,
  "szUserdefined6" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "FK_Kundengruppen" (
  "lID" INTEGER,
  "szBezeichnung" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "FK_Lager" (
  "lId" INTEGER,
  "Name" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "FK_LagerBestand" (
  "Bestand" DOUBLE,
  "lArtikelId" INTEGER,
  "lId" INTEGER PRIMARY KEY,
  "lLagerId" INTEGER,
  "Menge_Bestellt" DOUBLE,
  "System_created" TIMESTAMP,
  "System_created_user" VARCHAR(255) COLLATE NOCASE,
  "System_updated" TIMESTAMP,
  "System_updated_user" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "FK_Lagerjournal" (
  "dftBestand" DOUBLE,
  "dftBestellt" DOUBLE,
  "dftMenge" DOUBLE,
  "fSerienChargenNr" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "lAuftragsKennung" INTEGER,
  "lLagerId" INTEGER,
  "lNr" INTEGER,
  "lPos" INTEGER,
  "lType" INTEGER,
  "szArtikelNr" VARCHAR(255) COLLATE NOCASE,
  "szAuftragNr" VARCHAR(255) COLLATE NOCASE,
  "szBeschreibung" VARCHAR(255) COLLATE NOCASE,
  "szUser" VARCHAR(255) COLLATE NOCASE,
  "tsAktion" TIMESTAMP
);
CREATE TABLE "FK_LagerjournalSerienNr" (
  "dftMenge" DOUBLE,
  "lID" INTEGER,
  "lLagerjournalID" INTEGER,
  "lMenge" INTEGER,
  "lSerienNrID" INTEGER
);
CREATE TABLE "FK_Lieferant" (
  "Anschrift_Anrede" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Ansprech" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Email" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Fax" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Firma" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_HausNr" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Land" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Name" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Ort" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Plz" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Strasse" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Tel1" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Tel2" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Vorname" VARCHAR(255) COLLATE NOCASE,
  "Anschrift_Zusatz" VARCHAR(255) COLLATE NOCASE,
  "bKonditionen_EK_brutto" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "bKontierung_Umsaetze_Steuerbar" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "Konditionen_Zahlungsart" INTEGER,
  "Kontierung_EG_ID_Nr" VARCHAR(255) COLLATE NOCASE,
  "Kontierung_KreditorenNr" INTEGER,
  "Kostentraeger" INTEGER,
  "KundenNr_beim_Lieferanten" VARCHAR(255) COLLATE NOCASE,
  "Liefer_Ansprech" VARCHAR(255) COLLATE NOCASE,
  "Liefer_Firma" VARCHAR(255) COLLATE NOCASE,
  "Liefer_HausNr" VARCHAR(255) COLLATE NOCASE,
  "Liefer_Land" VARCHAR(255) COLLATE NOCASE,
  "Liefer_Name" VARCHAR(255) COLLATE NOCASE,
  "Liefer_Ort" VARCHAR(255) COLLATE NOCASE,
  "Liefer_Plz" VARCHAR(255) COLLATE NOCASE,
  "Liefer_Strasse" VARCHAR(255) COLLATE NOCASE,
  "Liefer_Vorname" VARCHAR(255) COLLATE NOCASE,
  "Liefer_Zusatz" VARCHAR(255) COLLATE NOCASE,
  "LieferantenNr" VARCHAR(255) COLLATE NOCASE,
  "lKontierungFrage_13b" INTEGER,
  "lProvEmpfaengerVorschlagID" INTEGER,
  "Matchcode" VARCHAR(255) COLLATE NOCASE,
  "SheetNr" INTEGER,
  "szUserdefined1" VARCHAR(255) COLLATE NOCASE,
  "szUserdefined2" VARCHAR(255) COLLATE NOCASE,
  "szUserdefined3" VARCHAR(255) COLLATE NOCASE,
  "szUserdefined4" VARCHAR(255) COLLATE NOCASE,
  "szUserdefined5" VARCHAR(255) COLLATE NOCASE,
  "szUserdefined6" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "FK_Lieferart" (
  "LieferartNr" INTEGER,
  "Text" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "FK_Lohnleistung" (
  "dftPreis" DOUBLE,
  "fInaktiv" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "Kontierung_ausland" INTEGER,
  "Kontierung_EG_steuerfrei" INTEGER,
  "Kontierung_inland" INTEGER,
  "lKontierung_Bau" INTEGER,
  "lKontierung_EG13b" INTEGER,
  "lKontierungWE_ausland" INTEGER,
  "lKontierungWE_EG_steuerfrei" INTEGER,
  "lKontierungWE_inland" INTEGER,
  "szBezeichnung" VARCHAR(255) COLLATE NOCASE,
  "szEinheit" VARCHAR(255) COLLATE NOCASE,
  "szMatchcode" VARCHAR(255) COLLATE NOCASE,
  "szNr" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "FK_Menge" (
  "ArtikelNr" VARCHAR(255) COLLATE NOCASE,
  "Menge" DOUBLE,
  "MengenNr" INTEGER,
  "System_created_user" VARCHAR(255) COLLATE NOCASE,
  "System_updated_user" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "FK_Nebenleistung" (
  "Bezeichnung" VARCHAR(255) COLLATE NOCASE,
  "Bezeichnung_kurz" VARCHAR(255) COLLATE NOCASE,
  "Kontierung_ausland" INTEGER,
  "Kontierung_EG_steuerfrei" INTEGER,
  "Kontierung_inland" INTEGER,
  "lKontierung_Bau" INTEGER,
  "lKontierung_EG13b" INTEGER,
  "lKontierungWE_ausland" INTEGER,
  "lKontierungWE_EG_steuerfrei" INTEGER,
  "lKontierungWE_inland" INTEGER,
  "NebenlNr" INTEGER
);
CREATE TABLE "FK_Nummerkreis" (
  "Bezeichnung" VARCHAR(255) COLLATE NOCASE,
  "Bezeichnung_Kurz" VARCHAR(255) COLLATE NOCASE,
  "Kennung" INTEGER
);
CREATE TABLE "FK_PosSum" (
  "AuftragsKennung" INTEGER,
  "AuftragsNr" VARCHAR(255) COLLATE NOCASE,
  "Summe_brutto" DOUBLE,
  "Summe_netto" DOUBLE,
  "System_created_user" VARCHAR(255) COLLATE NOCASE,
  "System_updated_user" VARCHAR(255) COLLATE NOCASE,
  "UstKonto" INTEGER,
  "UstSatz" DOUBLE,
  "UstSumme" DOUBLE
);
CREATE TABLE "FK_PosSumNeben" (
  "AuftragsKennung" INTEGER,
  "AuftragsNr" VARCHAR(255) COLLATE NOCASE,
  "Summe_brutto" DOUBLE,
  "Summe_netto" DOUBLE,
  "System_created_user" VARCHAR(255) COLLATE NOCASE,
  "System_updated_user" VARCHAR(255) COLLATE NOCASE,
  "UstKonto" INTEGER,
  "UstSatz" DOUBLE,
  "UstSumme" DOUBLE
);
CREATE TABLE "FK_Preis" (
  "lArtikelID" INTEGER,
  "lKundenID" INTEGER,
  "Menge" DOUBLE,
  "Vk_preis_eur" DOUBLE
);
CREATE TABLE "FK_Preisgruppe" (
  "lID" INTEGER
);
CREATE TABLE "FK_Preismatrix" (
  "ArtikelNr" VARCHAR(255) COLLATE NOCASE,
  "MengeNr" INTEGER,
  "PreisgrpNr" INTEGER,
  "Vk_preis_eur" DOUBLE
);
CREATE TABLE "FK_Produktgruppe" (
  "lID" INTEGER
);
CREATE TABLE "FK_Projekt" (
  "Bearbeiter" VARCHAR(255) COLLATE NOCASE,
  "Beschreibung" VARCHAR(255) COLLATE NOCASE,
  "BestellNr" VARCHAR(255) COLLATE NOCASE,
  "Bezeichnung" VARCHAR(255) COLLATE NOCASE,
  "Datum_StartIst" TIMESTAMP,
  "Datum_StartSoll" TIMESTAMP,
  "KundenMatchcode" VARCHAR(255) COLLATE NOCASE,
  "KundenNr" VARCHAR(255) COLLATE NOCASE,
  "PreisgrpNr" INTEGER,
  "ProjektNr" VARCHAR(255) COLLATE NOCASE,
  "Rabatt" DOUBLE,
  "SheetNr" INTEGER,
  "szUserdefined1" VARCHAR(255) COLLATE NOCASE,
  "szUserdefined2" VARCHAR(255) COLLATE NOCASE,
  "Waehrung" INTEGER
);
CREATE TABLE "FK_ProjektAdresse" (
  "lAnschriftID" INTEGER,
  "lID" INTEGER,
  "lKennung" INTEGER,
  "lProjektID" INTEGER
);
CREATE TABLE "FK_SEPAMandat" (
  "datCreated" TIMESTAMP,
  "datExpiration" TIMESTAMP,
  "datFirstUse" TIMESTAMP,
  "datLastUse" TIMESTAMP,
  "datReception" TIMESTAMP,
  "datRevokedAt" TIMESTAMP,
  "datValidTo" TIMESTAMP,
  "lCustomerId" INTEGER,
  "lID" INTEGER,
  "lRecurrent" INTEGER,
  "lStatus" INTEGER,
  "lType" INTEGER,
  "szMandateNr" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "FK_SerienNr" (
  "dftMengeFrei" DOUBLE,
  "dftMengeGesamt" DOUBLE,
  "fChargenNr" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "lArtikelID" INTEGER,
  "lID" INTEGER,
  "lLagerId" INTEGER,
  "szSerienNr" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "FK_SerNrAuftPos" (
  "dftMenge" DOUBLE,
  "lArtikelID" INTEGER,
  "lAuftragsKennung" INTEGER,
  "lAuftragsPosID" INTEGER,
  "lID" INTEGER,
  "lSerienNrID" INTEGER,
  "szAuftragsNr" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "FK_Steuersatz_Web" (
  "ID" INTEGER
);
CREATE TABLE "FK_Text" (
  "lID" INTEGER,
  "szText" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "FK_Textbaustein" (
  "LfNr" INTEGER,
  "lKategorie" INTEGER,
  "Text" VARCHAR(255) COLLATE NOCASE,
  "Text_Name" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "FK_Vertreter" (
  "bInaktiv" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "lID" INTEGER,
  "szBezeichnung" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "FK_Vorgang2Anschrift" (
  "lAnschriftId" INTEGER,
  "lID" INTEGER,
  "lVorgangId" INTEGER
);
CREATE TABLE "FK_VorgangAnschrift2Belegart" (
  "lBelegart" INTEGER,
  "lVorgang2AnschriftId" INTEGER
);
CREATE TABLE "FK_Warengruppe" (
  "ArtikelRabattgrp" INTEGER,
  "Bezeichnung" VARCHAR(255) COLLATE NOCASE,
  "Bezeichnung_kurz" VARCHAR(255) COLLATE NOCASE,
  "fKalkAutoUpdate" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "Kontierung_ausland" INTEGER,
  "Kontierung_EG_steuerfrei" INTEGER,
  "Kontierung_inland" INTEGER,
  "lKontierung_Bau" INTEGER,
  "lKontierung_EG13b" INTEGER,
  "lKontierungWE_ausland" INTEGER,
  "lKontierungWE_Bau" INTEGER,
  "lKontierungWE_EG_steuerfrei" INTEGER,
  "lKontierungWE_inland" INTEGER,
  "Parent" INTEGER,
  "System_created" TIMESTAMP,
  "System_created_user" VARCHAR(255) COLLATE NOCASE,
  "System_updated" TIMESTAMP,
  "System_updated_user" VARCHAR(255) COLLATE NOCASE,
  "WarengrpNr" INTEGER
);
CREATE TABLE "FK_Zahlungsbed" (
  "dftSkontoProz2" DOUBLE,
  "LNr" INTEGER,
  "lSkontoTage2" INTEGER,
  "lTageVorlauf" INTEGER,
  "lTagVonMonat" INTEGER,
  "Name" VARCHAR(255) COLLATE NOCASE,
  "Skonto_Proz" DOUBLE,
  "Skonto_Tage" INTEGER,
  "Skonto_Text_Rechnung" VARCHAR(255) COLLATE NOCASE,
  "Skonto_Text_Sonstige" VARCHAR(255) COLLATE NOCASE,
  "ZahlungszielTage" INTEGER
);
CREATE TABLE "LX_FINAMT" (
  "lID_FinAmtTyp" INTEGER,
  "szSteuerNr" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "LX_FINAMTTYP" (
  "lID_FinAmtTyp" INTEGER,
  "szBezeichnung" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "LX_FIRMA" (
  "lID_Firma" INTEGER,
  "szEUID" VARCHAR(255) COLLATE NOCASE,
  "szKtoRahmen" VARCHAR(255) COLLATE NOCASE,
  "szName" VARCHAR(255) COLLATE NOCASE,
  "szName2" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "LX_FIRMA_ADRESSE" (
  "lID_Besitzer" INTEGER,
  "lID_Land" INTEGER,
  "szHausnummer" VARCHAR(255) COLLATE NOCASE,
  "szOrt" VARCHAR(255) COLLATE NOCASE,
  "szPlz" VARCHAR(255) COLLATE NOCASE,
  "szStrasse" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "LX_KOSTENSTELLE" (
  "bStillgelegt" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "datErstelltAm" TIMESTAMP,
  "datGeaendertAm" TIMESTAMP,
  "lID_Kostenstelle" INTEGER,
  "szBezeichnung" VARCHAR(255) COLLATE NOCASE,
  "szKurz" VARCHAR(255) COLLATE NOCASE,
  "szUserErstellt" VARCHAR(255) COLLATE NOCASE,
  "szUserGeaendert" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "LX_KOSTENTRAEGER" (
  "bStillgelegt" SMALLINT NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  "datErstelltAm" TIMESTAMP,
  "datGeaendertAm" TIMESTAMP,
  "lID_Kostentraeger" INTEGER,
  "szBezeichnung" VARCHAR(255) COLLATE NOCASE,
  "szKurz" VARCHAR(255) COLLATE NOCASE,
  "szUserErstellt" VARCHAR(255) COLLATE NOCASE,
  "szUserGeaendert" VARCHAR(255) COLLATE NOCASE
);
CREATE TABLE "LX_LAND" (
  "lID_Land" INTEGER,
  "szName" VARCHAR(255) COLLATE NOCASE
);

-- Number ranges behind LexComm.NumberRegionNextValue (not a Lexware table): next number per key.
CREATE TABLE "STANDIN_NUMMERNKREIS" (
  "szKuerzel" VARCHAR(10) COLLATE NOCASE PRIMARY KEY,
  "lNaechsteNr" INTEGER
);

-- Seed
INSERT INTO "FK_Firma" ("lID_Firma", "bOneStopShopVerwenden", "bBrutto", "bStaffelpreise", "bLagerbuchungBeiRE", "bLagerbuchungBeiGu", "lNK_Preis", "lNK_Menge")
  VALUES (1, 0, 0, 0, 0, 0, 2, 2);
INSERT INTO "LX_FIRMA" ("lID_Firma", "szName", "szName2", "szEUID", "szKtoRahmen") VALUES (1, 'Musterfirma GmbH', '', 'DE123456789', 'SKR-03');
INSERT INTO "LX_LAND" ("lID_Land", "szName") VALUES (1, 'Deutschland');
INSERT INTO "LX_FIRMA_ADRESSE" ("lID_Besitzer", "lID_Land", "szStrasse", "szHausnummer", "szPlz", "szOrt") VALUES (1, 1, 'Musterstraße', '1', '12345', 'Musterstadt');
INSERT INTO "LX_FINAMTTYP" ("lID_FinAmtTyp", "szBezeichnung") VALUES (1, 'Umsatzsteuer');
INSERT INTO "LX_FINAMT" ("lID_FinAmtTyp", "szSteuerNr") VALUES (1, '123/456/78901');
INSERT INTO "FK_Config" ("szName", "lState") VALUES ('fArtikelReservierung', 0), ('fLBbeiDirektrechnung', 0),
  ('fLBbeiEingangsrechnung', 0), ('fBauleistung', 0), ('fEGleistung', 0);
INSERT INTO "FK_Lager" ("lId", "Name") VALUES (1, 'Hauptlager');
INSERT INTO "FK_Nummerkreis" ("Kennung", "Bezeichnung", "Bezeichnung_Kurz") VALUES (0, 'Angebot', 'AG'), (1, 'Auftragsbestätigung', 'AB'),
  (2, 'Lieferschein', 'LS'), (3, 'Rechnung', 'RG'), (4, 'Rechnungskorrektur', 'GU'), (5, 'Bestellung', 'B'), (8, 'Internetauftrag', 'IA'),
  (13, 'Proformarechnung', 'PR'), (15, 'Bestellanfrage', 'BA'), (16, 'Wareneingang', 'WE'), (18, 'Eingangsrechnung', 'ER'),
  (19, 'Lieferantengutschrift', 'LG'), (34, 'Gutschrift', 'GT');
INSERT INTO "STANDIN_NUMMERNKREIS" ("szKuerzel", "lNaechsteNr") VALUES ('KD', 10000), ('AG', 1000), ('AB', 1000), ('LS', 1000),
  ('RG', 1000), ('RE', 1000), ('B', 1000), ('IA', 1000), ('BA', 1000), ('WE', 1000), ('ER', 1000), ('LG', 1000), ('GT', 1000),
  ('GS', 1000), ('GU', 1000);
-- Tax keys and accounts (SKR-03, the accounts Lexware.7.vb uses for 19 % and 7 %)
INSERT INTO "BH_STEUERSCHLUESSEL" ("lNr", "dftProzent", "lKonto", "szKurz") VALUES (1, 19, 1776, 'USt 19%'), (2, 7, 1771, 'USt 7%'),
  (3, 0, 0, 'steuerfrei'), (4, 19, 1576, 'VSt 19%'), (5, 7, 1571, 'VSt 7%');
INSERT INTO "BH_STEUERAUTOMATIK" ("lKonto", "lSteuer", "datGueltigAb") VALUES (8400, 1, '2007-01-01 00:00:00.000'),
  (8300, 2, '2007-01-01 00:00:00.000'), (8200, 3, '2007-01-01 00:00:00.000'), (8125, 3, '2007-01-01 00:00:00.000'),
  (8337, 3, '2007-01-01 00:00:00.000'), (3400, 4, '2007-01-01 00:00:00.000'), (3300, 5, '2007-01-01 00:00:00.000'),
  (3200, 3, '2007-01-01 00:00:00.000'), (3425, 3, '2007-01-01 00:00:00.000'), (3120, 3, '2007-01-01 00:00:00.000');
INSERT INTO "FK_Warengruppe" ("WarengrpNr", "Bezeichnung", "Bezeichnung_kurz", "Parent", "Kontierung_inland", "Kontierung_ausland",
  "Kontierung_EG_steuerfrei", "lKontierung_Bau", "lKontierung_EG13b", "lKontierungWE_inland", "lKontierungWE_ausland",
  "lKontierungWE_EG_steuerfrei", "lKontierungWE_Bau")
  VALUES (1, 'Standard', 'STD', 0, 8400, 8200, 8125, 8337, 8337, 3400, 3200, 3425, 3120);
