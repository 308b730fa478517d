' Builds one EDIFACT DESADV despatch advice (UNOC syntax, D.96B, ITEK35) for a delivery note and
' writes it to the class's shared stream, one segment per write call. The order row, its item rows
' and a third row passed to GetGLN supply the data. selectedProfile switches optional parts on and
' off, and lc reads from and updates the database. The reference for the order lines is resolved
' first. Then come the interchange and message headers, dates, parties, tracking, consignment
' totals, and one LIN group per item and package. A running count of segments from UNH onward
' feeds the UNT trailer, and package numbers (NVE) collected along the way go to label printing
' when PDF output is on.
Imports System.Xml.XPath
Imports System.IO
Imports System.Net.Mail
Imports LexCom.Base
Imports System.Data.SqlClient
Imports RenriRel.LFEnums
Imports System.Windows.Forms
Imports Renci.SshNet
Imports RestSharp

Partial Public Class EDI
    ''' <summary>
    ''' Returns False when a required value is missing or the user cancels a prompt, and True once
    ''' UNT and UNZ are written; nothing already written to the stream before an early False is
    ''' taken back here.
    ''' </summary>
    Private Function WriteDeliveryCYNEVIA(ByVal order As DataRow, ByVal orderitems As DataTable, ByVal RG As DataRow) As Boolean
        Dim steuerNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim eu As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        Dim GLN_Kunde As String = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim GLN As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim GLN_Rechnung As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        ' Passes GLN_Kunde as the last argument where the other calls pass an empty string; the
        ' result only matters for special code 1003, where it replaces GLN_Anliefer.
        Dim GLN_Warenendempf As String = GetGLN(order, RG, GLNTyp.Warenendempf, GLN_Kunde)
        ' GLN_Anliefer starts from the same GetGLN type as GLN_Rechnung; its length, not
        ' GLN_Kunde's, later decides whether NAD+WS and NAD+ST use GLN_Kunde or the customer
        ' number.
        Dim GLN_Anliefer As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        ' pos counts the message segments from UNH up to but not including UNT; every segment
        ' write inside the message is followed by one increment, and UNB and UNZ stay outside the
        ' count.
        Dim pos As Integer = 0
        Dim itemPosNr As String
        Dim referenceorder As String = ""
        Dim deliverydate As Date

        Dim Reference As String
        Dim Paketnummern As String = ""

        ' The reference for RFF+VN is looked up in this order: a free field holding "B?:" (colon
        ' escaped with the UNOC release character ?) followed by the number up to ";", then the
        ' whole free field, then the prefix before ":" of the first item's szPosNr, then a prompt.
        ' For example, "xyz B?:4711;abc" gives 4711. Without the profile option, BestellNr is used
        ' as is.
        If selectedProfile.OrderRFFAFFChk Then
            If order("szUserdefined" & selectedProfile.OrderRFFAFFFreifeld).ToString.Contains("B?:") Then
                Reference = order("szUserdefined" & selectedProfile.OrderRFFAFFFreifeld).ToString
                Reference = Reference.Substring(Reference.IndexOf("B?:") + 3)
                If Reference.Contains(";") Then
                    referenceorder = Reference.Substring(0, Reference.IndexOf(";"))
                Else
                    referenceorder = Reference
                End If
            Else
                If Not String.IsNullOrEmpty(order("szUserdefined" & selectedProfile.OrderRFFAFFFreifeld).ToString) Then
                    referenceorder = order("szUserdefined" & selectedProfile.OrderRFFAFFFreifeld).ToString.Trim
                Else
                    ' This fallback reads row 0, so it needs at least one item row.
                    If orderitems.Rows(0)("szPosNr").ToString.Contains(":") Then
                        referenceorder = orderitems.Rows(0)("szPosNr").ToString.Substring(0, orderitems.Rows(0)("szPosNr").ToString.IndexOf(":"))
                    Else
                        RaiseEvent Message("die Bestellnummer wird nicht erkannt, weder im Freifeld noch in der Position", "", frmTransferImport.LogIcons.Error)
                        ' InputBox returns an empty string on Cancel as well, so cancelling aborts
                        ' the export with False.
                        referenceorder = InputBox("Bestellnummer von Lieferschein " & order("AuftragsNr") & ": ", "Eingabe Bestellnummer")
                        If String.IsNullOrEmpty(referenceorder) Then
                            Return False
                        End If
                    End If
                End If
            End If
        Else
            referenceorder = order("BestellNr")
        End If
        ' An empty answer here stops the export, like the prompt above.
        If String.IsNullOrEmpty(referenceorder) Then
            RaiseEvent Message("die Bestellnummer wird nicht erkannt, weder im Freifeld noch in der Position/Auftrag", "", frmTransferImport.LogIcons.Error)
            referenceorder = InputBox("Bestellnummer des Auftrags " & order("AuftragsNr") & " angeben: ")
            If String.IsNullOrEmpty(referenceorder) Then
                Return False
            End If
        End If

        'VA/AVIS
        'UNB
        If Not String.IsNullOrEmpty(GLN) Then
            ' Both branches write the same UNB: own GLN with qualifier 14, the partner id from the
            ' free field named by OrderAbsenderEDIFF, date yyMMdd:HHmm and control reference
            ' SheetNr + 1. Code 1003 only adds the switch of GLN_Anliefer to the final recipient.
            If selectedProfile.SpecialCode.Contains("1003") Then
                stream.write("UNB+UNOC:3+" & GLN & ":14+" & order("szUserdefined" & selectedProfile.OrderAbsenderEDIFF) & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "'") 'Absender,profile.DBfrom
                GLN_Anliefer = GLN_Warenendempf
            Else
                stream.write("UNB+UNOC:3+" & GLN & ":14+" & order("szUserdefined" & selectedProfile.OrderAbsenderEDIFF) & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "'") 'Absender,profile.DBfrom
            End If
        Else
            ' Without an own GLN no UNB is written, but the method carries on until NAD+SU, where
            ' the same missing GLN returns False.
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        'UNH MessageID
        stream.write("UNH+" & order("SheetNr") & "+DESADV:D:96B:UN:ITEK35'")
        ' The UNH just written is segment 1; its reference SheetNr is repeated in UNT, while UNB
        ' and UNZ use SheetNr + 1.
        pos += 1
        stream.write("BGM+351+" & order("AuftragsNr") & "'")  '25
        pos += 1
        ' DTM+137 is the document date taken from the order's entry date; deliverydate is then
        ' reused for the delivery date.
        deliverydate = CDate(order("Datum_erfassung"))
        stream.write("DTM+137:" & deliverydate.ToString("yyyyMMdd") & ":102'")
        pos += 1
        ' With the option on, DTM+11 (despatch, always today) and DTM+17 (delivery) are added;
        ' with it off, neither is written.
        If selectedProfile.DeliveryDateChk Then
            If IsDate(order("szuserdefined" & selectedProfile.DeliveryDateFreifeld)) Then
                deliverydate = CDate(order("szuserdefined" & selectedProfile.DeliveryDateFreifeld))
                ' A free-field date more than one month in the past is refused, e.g. a date five
                ' weeks back returns False.
                If deliverydate < Now.AddMonths(-1) Then
                    RaiseEvent Message("im Freifeld " & selectedProfile.DeliveryDateFreifeld & " befindet sich ein falsches Anlieferdatum", "", frmTransferImport.LogIcons.Error)
                    Return False
                End If
                stream.write("DTM+11:" & Now.ToString("yyyyMMdd") & ":102'")
                pos += 1
                stream.write("DTM+17:" & deliverydate.ToString("yyyyMMdd") & ":102'")
                pos += 1
            Else
                RaiseEvent Message("im Freifeld " & selectedProfile.DeliveryDateFreifeld & " befindet sich kein Anlieferdatum", "", frmTransferImport.LogIcons.Exclamation)
                deliverydate = Now
                stream.write("DTM+11:" & Now.ToString("yyyyMMdd") & ":102'")
                pos += 1
                ' Without a usable date, the delivery date is derived from today: Wednesday plus 5
                ' and Thursday plus 4 both land on Monday, and any other day gets plus 3, e.g.
                ' Monday gives Thursday and Friday gives Monday.
                Select Case deliverydate.DayOfWeek
                    Case DayOfWeek.Wednesday
                        stream.write("DTM+17:" & DateAdd(DateInterval.Day, 5, deliverydate).ToString("yyyyMMdd") & ":102'")
                    Case DayOfWeek.Thursday
                        stream.write("DTM+17:" & DateAdd(DateInterval.Day, 4, deliverydate).ToString("yyyyMMdd") & ":102'")
                    Case Else
                        stream.write("DTM+17:" & DateAdd(DateInterval.Day, 3, deliverydate).ToString("yyyyMMdd") & ":102'")
                End Select
                pos += 1
            End If
        Else
            deliverydate = Now
        End If
        'NAD MS - Messagesender Message Sender
        If Not String.IsNullOrEmpty(GLN) Then
            ' NAD+SU names the own company by its GLN, with the address text built by GetAdress; a
            ' missing GLN ends the export in the branch below.
            stream.write("NAD+SU+" & GLN & "::ZZZ" & GetAdress(GLN, "FK_Kunde", True) & "'") '10
            pos += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        ' If the header text carries "Lieferadresse?:", the NAD+WS party is parsed from that text
        ' with GLN_Anliefer passed in; the emptiness test calls the parser with other arguments
        ' than the write. Otherwise the party comes from customer master data.
        If order("Texte_Kopftext").ToString.Contains("Lieferadresse?:") Or order("Texte_Kopftext").ToString.Contains("Lieferadresse?:") Then
            'Lieferadresse steht in den Kopftext
            If Not String.IsNullOrEmpty(GetAdressFromKopftext(order("Texte_Kopftext"), False, "")) Then
                stream.write("NAD+WS+" & GetAdressFromKopftext(order("Texte_Kopftext"), True, GLN_Anliefer) & "'")
                pos += 1
            Else
                RaiseEvent Message("Lieferadresse in den Vorbemerkungen kann nicht erkannt werden", "", frmTransferImport.LogIcons.Error)
            End If
        Else
            'Lieferadresse stammt aus der Adresse der Kundenstammdaten
            If Not String.IsNullOrEmpty(GLN_Kunde) Then
                ' A GLN has 13 digits, so any other length of GLN_Anliefer falls back to the
                ' customer number as party id; in the 13-digit case the id written is GLN_Kunde.
                If GLN_Anliefer.Length = 13 Then
                    stream.write("NAD+WS+" & GLN_Kunde & "::ZZZ" & GetAdress(GLN_Kunde, "FK_Kunde", True) & "'")
                    pos += 1
                Else
                    RaiseEvent Message("GLN Nummer wurde nicht angegeben, Kundennummer " & order("KundenNr") & " wird verwendet", "", frmTransferImport.LogIcons.Info)
                    stream.write("NAD+WS+" & order("KundenNr") & "::ZZZ" & GetAdressFromKundenNr(order("KundenNr"), True) & "'")
                    pos += 1
                End If
            Else
                stream.write("NAD+WS+" & order("KundenNr") & "::ZZZ" & GetAdressFromKundenNr(order("KundenNr"), True) & "'")
                pos += 1
            End If
        End If


        ' NAD+ST uses the header address only when the text has no "GLN " marker; with the marker,
        ' master data is used. A parsed address that already contains "+GLN_Kunde:", or an empty
        ' GLN_Kunde, means no ST segment at all.
        If order("Texte_Kopftext").ToString.Contains("Lieferadresse?:") And Not order("Texte_Kopftext").ToString.Contains("GLN ") Then
            'Lieferadresse steht in den Kopftext
            If Not String.IsNullOrEmpty(GetAdressFromKopftext(order("Texte_Kopftext"), True, "")) Then
                If Not GetAdressFromKopftext(order("Texte_Kopftext"), True, "").Contains("+" & GLN_Kunde & ":") And Not String.IsNullOrEmpty(GLN_Kunde) Then
                    stream.write("NAD+ST+" & GetAdressFromKopftext(order("Texte_Kopftext"), True, "") & "'")
                    pos += 1
                End If
            Else
                RaiseEvent Message("Lieferadresse in den Vorbemerkungen kann nicht erkannt werden", "", frmTransferImport.LogIcons.Error)
            End If
        Else
            'Lieferadresse stammt aus der Adresse der Kundenstammdaten
            If Not String.IsNullOrEmpty(GLN_Kunde) Then
                If GLN_Anliefer.Length = 13 Then
                    stream.write("NAD+ST+" & GLN_Kunde & "::ZZZ" & GetAdress(GLN_Kunde, "FK_Kunde", True) & "'")
                    pos += 1
                Else
                    RaiseEvent Message("GLN Nummer wurde nicht angegeben, Kundennummer " & order("KundenNr") & " wird verwendet", "", frmTransferImport.LogIcons.Info)
                    stream.write("NAD+ST+" & order("KundenNr") & "::ZZZ" & GetAdressFromKundenNr(order("KundenNr"), True) & "'")
                    pos += 1
                End If
            Else
                stream.write("NAD+ST+" & order("KundenNr") & "::ZZZ" & GetAdressFromKundenNr(order("KundenNr"), True) & "'")
                pos += 1
            End If
        End If

        ' The tracking number is the first line after the first marker in the footer text, checked
        ' in the order Track-ID, Sendenummer, Sendungsnummer. It becomes the conveyance reference
        ' in TDT+13.
        If order("Texte_Fusstext").ToString.Contains("Track-ID") Then
            'TrackNr
            Dim temp() As String = Split(order("Texte_Fusstext"), "Track-ID")
            Dim Trackingnumber As String = Split(temp(1).Trim, vbCrLf)(0).Trim
            stream.write("TDT+13+" & Trackingnumber & "+30'")
            pos += 1
            Trackingnumber = String.Empty
            For i = 1 To Split(temp(1), vbCrLf).Count - 1
                Trackingnumber &= Split(temp(1), vbCrLf)(i).Trim & "; "
            Next
        ElseIf order("Texte_Fusstext").ToString.Contains("Sendenummer") Then
            'HermesTrackNr
            Dim temp() As String = Split(order("Texte_Fusstext"), "Sendenummer")
            Dim Trackingnumber As String = Split(temp(1), vbCrLf)(0).Trim
            ' Only the two number variants strip an escaped colon: "Sendenummer?: 123456" followed
            ' by a line break gives 123456.
            Trackingnumber = Replace(Trackingnumber, "?:", "").Trim
            stream.write("TDT+13+" & Trackingnumber & "+30'")
            pos += 1
            Trackingnumber = String.Empty
            For i = 1 To Split(temp(1), vbCrLf).Count - 1
                Trackingnumber &= Split(temp(1), vbCrLf)(i).Trim & "; "
            Next
        ElseIf order("Texte_Fusstext").ToString.Contains("Sendungsnummer") Then
            'HermesTrackNr
            Dim temp() As String = Split(order("Texte_Fusstext"), "Sendungsnummer")
            Dim Trackingnumber As String = Split(temp(1), vbCrLf)(0).Trim
            Trackingnumber = Replace(Trackingnumber, "?:", "").Trim
            stream.write("TDT+13+" & Trackingnumber & "+30'")
            pos += 1
            Trackingnumber = String.Empty
            For i = 1 To Split(temp(1), vbCrLf).Count - 1
                Trackingnumber &= Split(temp(1), vbCrLf)(i).Trim & "; "
            Next
        Else
            ' Without any marker no TDT is written; the message box only informs, and the export
            ' continues.
            MessageBox.Show("Lieferschein " & order("AuftragsNr") & " enthält keine Sendungsnummer" & vbCrLf & "in Nachbemerkungen fehlt der Text" & vbCrLf & "Track-ID oder Sendenummer vor der Trackingnummer" & vbCrLf & vbCrLf & "Dieser Lieferschein muss mit Trackinnummer erneut exportiert werden", "Trackingfehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If


        'CPS 
        stream.write("CPS+1'") 'Verpackungssequenznummer (CPS, 0164), das unterm
        ' CPS+1 is the consignment level, which is why each package level below uses Paket + 1
        ' with 1 as parent.
        pos += 1

        'PAC
        If GetpackcountCYNEVIA(orderitems, "@") = 0 Then
            ' A package count of zero is still reported as one carton, so PAC never carries 0.
            stream.write("PAC+1++CT'") 'Verpackungssequenznummer (CPS, 0164), das unterm
        Else
            stream.write("PAC+" & GetpackcountCYNEVIA(orderitems, "@") & "++CT'") 'Verpackungssequenznummer (CPS, 0164), das unterm
        End If
        pos += 1

        'MEA Gesamtgewicht in Kilogramm
        stream.write("MEA+AAE+BW+KGM:" & Gesamtgewicht(orderitems).ToString.Replace(",", ".") & "'")
        ' The total weight is formatted by the current culture, so a decimal comma is swapped for
        ' a point.
        pos += 1

        ' POSNRGS numbers the LIN lines actually written, starting at 1, so positions skipped by
        ' the reference filter use no number. paketNr holds the last package handled, -1 meaning
        ' none.
        Dim POSNRGS As Integer = 1
        Dim paketNr As Integer = -1
        Dim Paket As Integer = 1

        Dim geaendert As Boolean = False
        ' An item row can be spread over several packages; the inner loop runs once per "@"
        ' package assignment counted by GetItemPackPosCount.
        For Each item As DataRow In orderitems.Rows
            If String.IsNullOrEmpty(GetPackNr(item, 1, "@")) Then
                RaiseEvent Message("in Auftrag " & order("AuftragsNr") & " Artikel " & item("ArtikelNr") & " fehlt die Paketzuweisung '@'", "", frmTransferImport.LogIcons.Exclamation)
            Else
                Paket = GetPackNr(item, 1, "@")
            End If
            For pcounter = 1 To GetItemPackPosCount(item, "@", "@")

                'POSNR
                Paket = GetPackNr(item, pcounter, "@")
                ' A package number different from paketNr enters this block. After a repeated
                ' number, paketNr is reset to -1, so the next assignment enters again; the
                ' Paketnummern list and the PosText test keep package segments and NVE text from
                ' being written twice.
                If (GetPackNr(item, pcounter, "@") <> paketNr) And Not String.IsNullOrEmpty(GetPackNr(item, pcounter, "@")) Then
                    If selectedProfile.createPDF Then
                        ' Package segments and the comma-separated NVE list are built only with
                        ' PDF output on; each NVE comes from GenerateNVE with a fixed number, the
                        ' order number and the package. Package 1 gives "CPS+2+1'", followed by
                        ' PAC, PCI+33E and GIN+BJ carrying the NVE.
                        If Not Paketnummern.Contains(GenerateNVE("4251139500008", order("AuftragsNr"), Paket)) Then
                            If Not String.IsNullOrEmpty(Paketnummern) Then
                                Paketnummern &= ","
                            End If
                            Paketnummern &= GenerateNVE("4251139500008", order("AuftragsNr"), Paket)
                            'Paket
                            stream.write("CPS+" & Paket + 1 & "+1'")
                            pos += 1
                            stream.write("PAC+1++CT'")
                            pos += 1
                            stream.write("PCI+33E'")
                            pos += 1
                            stream.write("GIN+BJ+" & GenerateNVE("4251139500008", order("AuftragsNr"), Paket) & "'")
                            pos += 1
                        End If
                    End If

                    ' Regardless of the PDF setting, the NVE is written back into the item's
                    ' PosText in FK_AuftragPos. An existing "@<package>" marker is replaced by
                    ' "NVE <number>"; otherwise a new line "NVE <number>" is appended. Single
                    ' quotes in LNr are doubled for the SQL text.
                    If Not item("PosText").ToString.Contains(GenerateNVE("4251139500008", order("AuftragsNr"), Paket)) Then

                        If lc.CheckExistance("SELECT * FROM FK_AuftragPos WHERE PosText LIKE '%@" & Paket & "%' AND LNr = '" & item("LNr").ToString.Replace("'", "''") & "'") Then
                            lc.ExecuteNonQuery("UPDATE FK_AuftragPos SET PosText = REPLACE(PosText, '@" & Paket & "', 'NVE " & GenerateNVE("4251139500008", order("AuftragsNr"), Paket) & "') WHERE LNr = '" & item("LNr").ToString.Replace("'", "''") & "'")
                        Else
                            lc.ExecuteNonQuery("UPDATE FK_AuftragPos SET PosText = ISNULL(PosText,'') + '" & vbCrLf & "NVE " & GenerateNVE("4251139500008", order("AuftragsNr"), Paket) & "' WHERE LNr = '" & item("LNr").ToString.Replace("'", "''") & "'")
                        End If
                    End If

                    ' GetPackNr is called here without a counter, so paketNr takes what that call
                    ' returns for the row, not necessarily Paket.
                    If GetPackNr(item) > 0 Then
                        paketNr = GetPackNr(item)
                    End If
                Else
                    paketNr = -1
                End If

                'POSTEXT
                If CBool(item("szPosNr").contains(":")) Then
                    itemPosNr = Split(item("szPosNr"), ":", 2)(1)
                    ' Only positions whose order prefix equals the current reference are written.
                    ' After a match, a differing prefix switches the reference and that position
                    ' is written under it. With reference A and positions A, A, B, B, both A are
                    ' written under reference A and both B under reference B.
                    If geaendert And (referenceorder <> Split(item("szPosNr"), ":", 2)(0)) Then
                        referenceorder = Split(item("szPosNr"), ":", 2)(0)
                    ElseIf referenceorder = Split(item("szPosNr"), ":", 2)(0) Then
                        geaendert = True
                    Else
                        Continue For
                    End If
                Else
                    itemPosNr = item("szPosNr")
                End If

                ' The EAN setting picks the article code: "0" the main barcode, "1" to "6" the
                ' FK_Artikel user field whose suffix is the setting's second value, anything else
                ' the article number with dashes removed.
                Dim paramEAN As String = rw.Read("EAN", 0, "")
                Dim EANbarcode As String
                If paramEAN = "0" Then
                    EANbarcode = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "'")
                ElseIf paramEAN = "1" OrElse paramEAN = "2" OrElse paramEAN = "3" OrElse paramEAN = "4" OrElse paramEAN = "5" OrElse paramEAN = "6" Then
                    EANbarcode = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "'")
                Else
                    EANbarcode = Replace(item("ArtikelNr").ToString.Trim, "-", "")
                End If
                'not saved in pos/393 ArtNr/25 warennr
                If selectedProfile.ItemPosNrAusDatei Then
                    ' The LIN line number is either the number from szPosNr or the running
                    ' POSNRGS; RFF+LI repeats the same choice, so both agree.
                    stream.write("LIN+" & itemPosNr & "++" & EANbarcode & ":MF'")
                Else
                    stream.write("LIN+" & POSNRGS & "++" & EANbarcode & ":MF'")
                End If
                pos += 1
                ' The check follows the LIN write, so when False is returned a LIN with an empty
                ' code is already in the stream.
                If String.IsNullOrEmpty(EANbarcode) Then
                    RaiseEvent Message("Artikel Code wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
                    Return False
                End If
                Dim ANZAHLGES As Integer
                ' Under code 1003, user field 5 of the article gives the maximum pieces per
                ' package and must be positive. With quantity 10 and 4 per package, package 3
                ' passes (10 − 8 = 2), while package 4 fails because 10 − 16 and 10 − 12 are both
                ' negative.
                If selectedProfile.SpecialCode.Contains("1003") Then
                    If Val(lc.GetValue("SELECT szUserdefined5 FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "'")) > 0 Then
                        ANZAHLGES = Val(lc.GetValue("SELECT szUserdefined5 FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "'"))
                        If Val(item("Artikel_Menge") - pcounter * ANZAHLGES) >= 0 OrElse CInt(Val(item("Artikel_Menge")) - ((pcounter - 1) * ANZAHLGES)) >= 0 Then
                            'in ordnung
                        Else
                            RaiseEvent Message("Artikel " & item("ArtikelNr") & ": Restmenge wird negativ, Anzahl Kolli prüfen", "", frmTransferImport.LogIcons.Error)
                            Return False
                        End If
                    Else
                        RaiseEvent Message("Artikel " & item("ArtikelNr") & ": keine maximale Stückzahl pro Kolli angegeben", "", frmTransferImport.LogIcons.Error)
                        Return False
                    End If
                Else
                    If pcounter = 1 Then
                        ' Otherwise the quantity is split over the packages and the first one also
                        ' takes the remainder: 10 pieces in 3 packages give 3 + 1 = 4 first and 3
                        ' for each other. CInt rounds the division to the nearest whole number.
                        ANZAHLGES = CInt(Val(item("Artikel_Menge")) / GetItemPackcount(item, "@@", "@")) + CInt(Val(item("Artikel_Menge"))) Mod GetItemPackcount(item, "@@", "@")
                    Else
                        ANZAHLGES = CInt(Val(item("Artikel_Menge")) / GetItemPackcount(item, "@@", "@"))
                    End If
                End If

                ' QTY+12 takes the despatched quantity from GetQTYPackNr for this package
                ' assignment, with a decimal comma turned into a point.
                stream.write("QTY+12:" & GetQTYPackNr(item, pcounter, "@").Replace(",", ".") & ":PCE'")
                pos += 1
                ' RFF+VN carries the reference as resolved above or switched by the prefix filter,
                ' RFF+AAJ the own order number, and RFF+FI the unsplit szPosNr.
                stream.write("RFF+VN:" & referenceorder & "'")
                pos += 1
                If selectedProfile.ItemPosNrAusDatei Then
                    stream.write("RFF+LI:" & itemPosNr & "'")
                Else
                    stream.write("RFF+LI:" & POSNRGS & "'")
                End If
                pos += 1
                stream.write("RFF+AAJ:" & order("AuftragsNr") & "'") '25
                pos += 1
                stream.write("RFF+FI:" & item("szPosNr") & "'") 'Lfd./Lagerposnr in die Lieferung 25/375
                pos += 1
                POSNRGS += 1
            Next
        Next

        ' UNT counts pos plus one for itself; UNZ reports one message and repeats the UNB
        ' reference SheetNr + 1.
        stream.write("UNT+" & pos + 1 & "+" & order("SheetNr") & "'")
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'") 'Anzahl Nachrichten

        Try
            ' Labels are printed for the NVEs split from the comma list; a failure while printing
            ' is caught and ignored, so the method still returns True.
            If selectedProfile.createPDF Then
                PrintWithFOP(order("AuftragsNr"), IPlugin.Ordertype.Lieferschein, selectedProfile.FOPEtikettenVorlage, "Etiketten", Split(Paketnummern, ","))
            End If
        Catch ex As Exception

        End Try

        Return True
    End Function
End Class
