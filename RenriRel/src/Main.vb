' Shared application state and helpers live in one module: license and update objects, the
' selected profile, a registry helper, the tray icon, and the enums and lists used by importers
' and orders. Country handling loads an iso.ini table from the startup folder when the module
' initialises and falls back to a built-in semicolon-separated table. GetIsoCode turns a country
' name into a code, and isEU builds on it. CSV export goes through DataTableToCSV, which escapes
' each cell with ToCsvEscapeString. The other functions are standalone utilities for rendering
' text to bitmaps, computing delivery dates and truncating strings.
Imports LexCom.LexComm
Imports LexLicUpd

Module Main
    ''' <summary>
    ''' The licenser and the updater are both built from the running assembly and the same program
    ''' name, so they refer to the same product.
    ''' </summary>
    Public lic As New Licenser(Reflection.Assembly.GetExecutingAssembly, "RenriRel")
    Public upd As New Updater(Reflection.Assembly.GetExecutingAssembly, "RenriRel")
    Public selectedProfile As Profile
    Public globalProfile As ProfileGlobal
    Public selectedProfilePath As String

    ''' <summary>
    ''' Declared WithEvents so that tray_MouseDoubleClick can attach to it with a Handles clause.
    ''' </summary>
    Public WithEvents tray As New NotifyIcon

    Public rw As New RegistryWorker("TormeLio\RenriRel")
    Public lc As New LexComm("_lex_comm_auth_")
    Public er As Boolean = False
    Public lexV As Double
    Public isbusy As Boolean = False

    Public tempUserObject As DataTable

#Region "Importerweiterungen"
    ''' <summary>
    ''' Assigning Nothing to a structure gives default field values: FileType becomes 0
    ''' (ExcelCSVImport), and Suffix and the three forms are null references.
    ''' </summary>
    Public Lictype As lType = Nothing
    ''' <summary>
    ''' Members are numbered from 0 in declaration order, so inserting a member in the middle
    ''' changes the value of every member after it.
    ''' </summary>
    Public Enum FileType
        ExcelCSVImport
        StratoXMLImport
        iDeal
        OpentransXMLImport
        csvOhneExcelImport
        Invoice2go
        Shopfactory
        Afterbuy
        LexMOBIL
        LexwareXML
        ZooPlusXML
        MeiappsXML
        ebayCSV
        EDI
        iDealXML
        IDEV
        SobXML
        EDIVDA
        epagesXML
        AldavelXML
        TabInput
        opencofakt
        gallatec
        PriteNix
        TelvoliaXML
        IxneReleservice
    End Enum
    ''' <summary>
    ''' Holds the file type, a collection of suffixes, and the settings, import and export forms
    ''' that belong to one import format.
    ''' </summary>
    Structure lType
        Public FileType As FileType
        Public Suffix As Microsoft.VisualBasic.Collection
        Public FormSettings, FormImport, FormExport As Form
    End Structure
    ''' <summary>
    ''' Each value is the index of a semicolon-separated field in an isocodes entry. Index 0 is the
    ''' country name, so the numbering starts at 1; for example, ISO_3166_ALPHA_3 = 2 selects "DEU"
    ''' from the Deutschland entry.
    ''' </summary>
    Public Enum isocode
        ISO_3166_ALPHA_2 = 1
        ISO_3166_ALPHA_3 = 2
        ISO_3166_numerisch = 3
        tld = 4
        IOC = 5
        ISO_3166_2 = 6
        UN_LOCODE = 7
    End Enum
#End Region

    ''' <summary>
    ''' Pairs an order number with its order type from IPlugin.Ordertype.
    ''' </summary>
    Structure Auftrag
        Public Nr As String
        Public Kennung As IPlugin.Ordertype
    End Structure

    Public AuftragsNrs As New List(Of Auftrag)

    ''' <summary>
    ''' Double-clicking the tray icon toggles the main form. A minimised form is restored and shown
    ''' in the taskbar again, and any other state is minimised and hidden from the taskbar.
    ''' </summary>
    Sub tray_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles tray.MouseDoubleClick
        If frmMain.WindowState = FormWindowState.Minimized Then
            frmMain.WindowState = FormWindowState.Normal
            frmMain.ShowInTaskbar = True
            Return
        End If
        frmMain.WindowState = FormWindowState.Minimized
        frmMain.ShowInTaskbar = False
    End Sub

    ''' <summary>
    ''' Convenience overload that renders the text with no padding.
    ''' </summary>
    Public Function Text2Bitmap(Text As String, Font As Font, ForeColor As Color, BackColor As Color) As Image
        Return Text2Bitmap(Text, Font, ForeColor, BackColor, 0)
    End Function

    Public Function Text2Bitmap(Text As String, Font As Font, ForeColor As Color, BackColor As Color, Padding As Integer) As Image
        ' The bitmap size is the measured text size plus the padding on each side. For example,
        ' text measuring 50x15 with Padding 4 gives a 58x23 image, and the text is drawn at (4,4).
        Dim size = TextRenderer.MeasureText(Text, Font)
        Dim width = size.Width + Padding * 2
        Dim height = size.Height + Padding * 2

        ' The caller receives this bitmap and is responsible for disposing of it. Only the
        ' Graphics object and the brushes are released here.
        Dim ImageText As New Bitmap(width, height)
        Using g = Graphics.FromImage(ImageText)
            Using backBrush As New SolidBrush(BackColor), foreBrush As New SolidBrush(ForeColor)
                g.FillRectangle(backBrush, 0, 0, width, height)
                g.DrawString(Text, Font, foreBrush, Padding, Padding)
            End Using
        End Using

        Return ImageText
    End Function

    Private csvImporter As New csvImport
    ''' <summary>
    ''' The iso.ini file is loaded once, during module initialisation, using ';' as the separator.
    ''' GetIsoCode reads only its first two columns.
    ''' </summary>
    Public dtisocode As DataTable = csvImporter.ImportCSVinDatatable(Application.StartupPath + "\iso.ini", ";")

    'Hilfsmethode zum ermitteln des Ländercodes
    Public Function GetIsoCode(country As String, code As isocode) As String
        ' An empty or null country is treated as Deutschland.
        If String.IsNullOrEmpty(country) Then country = "Deutschland"
        ' Any two-letter input is returned unchanged whatever code is requested, so "DE" with
        ' ISO_3166_ALPHA_3 still returns "DE".
        If country.Length = 2 Then Return country

        Try
            ' Single quotes are doubled so the name can sit inside a DataTable.Select filter
            ' literal. Any exception from the external table is swallowed, and the lookup then
            ' falls through to the built-in list.
            If dtisocode IsNot Nothing AndAlso dtisocode.Select(dtisocode.Columns(0).ColumnName + "='" + country.Replace("'", "''") + "'").Count > 0 Then
                ' Returns the second column of the first matching row. The requested code kind is
                ' ignored on this path.
                Return dtisocode.Select(dtisocode.Columns(0).ColumnName + "='" + country.Replace("'", "''") + "'").FirstOrDefault()(dtisocode.Columns(1).ColumnName)
            End If
        Catch ex As Exception
        End Try
        ' Fallback to the built-in table. The first entry whose name matches wins.
        For Each item In isocodes
            ' The comparison ignores case. Appending ';' makes it an exact name match, so "Niger"
            ' does not match "Nigeria;…" and "France" does not match "France métropolitaine;…".
            If item.ToLower.StartsWith(country.ToLower + ";") Then
                ' The isocode value is used directly as the field index. Entries with an empty
                ' field, such as Kosovo, return an empty string instead of throwing.
                Return item.Split(";")(code)
            End If
        Next
        ' Reached only when neither the external table nor the built-in list knows the name.
        Throw New Exception("missing country code: " + country)
    End Function


    ''' <summary>
    ''' Resolves the name to an alpha-2 code and checks it against a fixed list. Unknown names
    ''' propagate the exception from GetIsoCode. Two-letter input is compared exactly as given, so
    ''' "de" yields False.
    ''' </summary>
    Public Function isEU(country As String) As Boolean
        Select Case GetIsoCode(country, isocode.ISO_3166_ALPHA_2)
            ' The list holds both GR and EL for Greece, and the code EU, which the Europäische
            ' Union entry in the table resolves to.
            Case "BE", "BG", "DK", "DE", "EE", "FI", "FR", "GR", "EL", "IE", "IT", "HR", "LV", "LT", "LU", "MT", "NL", "AT", "PL", "PT", "RO", "SE", "SK", "SI", "ES", "CZ", "HU", "CY", "EU"
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Function ToCsvEscapeString(src As String, separator As Char) As String
        If String.IsNullOrEmpty(src) Then Return String.Empty
        ' Only values containing the separator or a line break are wrapped in quotes. Null or empty
        ' input gives an empty string.
        If src.Contains(separator) OrElse src.Contains(vbCr) OrElse src.Contains(vbLf) Then
            ' Quotes inside the value are doubled before wrapping. For example, a"b;c with
            ' separator ';' becomes "a""b;c".
            Return """" + src.Replace("""", """""") + """"
        End If

        Return src
    End Function

    ''' <summary>
    ''' Datum is late-bound and must expose Ticks and AddDays like a DateTime. The return type is
    ''' Object.
    ''' </summary>
    Public Function GetDeliveryDate(Datum As Object, AddDays As Integer, is_Satruday_Workingday As Boolean)
        If Datum Is Nothing Then Datum = Now
        ' A missing date or a date in the past is replaced by the current time.
        If Datum.Ticks < Now.Ticks Then Datum = Now

        ' Checks every day from today through today+AddDays inclusive. Each Sunday adds one day,
        ' and each Saturday adds one day when Saturday is not a working day. For example, on a
        ' Friday with AddDays 2, Saturday and Sunday both fall in range, so the result is now + 4
        ' days.
        For i As Integer = 0 To AddDays
            If Now.AddDays(i).DayOfWeek = DayOfWeek.Sunday Then Datum = Datum.AddDays(1)
            If Now.AddDays(i).DayOfWeek = DayOfWeek.Saturday And is_Satruday_Workingday = False Then Datum = Datum.AddDays(1)
        Next

        ' The requested offset is added after the weekend days counted in the loop.
        Return Datum.AddDays(AddDays)
    End Function

    ''' <summary>
    ''' Writes a header row, then one line per DataRow. The separator goes between columns but not
    ''' after the last one. A table with no rows produces only the header line.
    ''' </summary>
    Public Function DataTableToCSV(dt As DataTable, seperator As Char) As String
        Dim CSV As New Text.StringBuilder

        For i As Integer = 0 To dt.Columns.Count - 1
            ' The header text is the column's ToString result and is appended without escaping.
            CSV.Append(dt.Columns(i))
            If i < dt.Columns.Count - 1 Then CSV.Append(seperator)
        Next

        CSV.AppendLine()

        For Each dr As DataRow In dt.Rows
            For i As Integer = 0 To dt.Columns.Count - 1
                ' DBNull cells become empty strings through ToString. Each value is escaped so
                ' that separators or line breaks inside it stay within one field.
                CSV.Append(ToCsvEscapeString(dr(i).ToString(), seperator))

                If i < dt.Columns.Count - 1 Then CSV.Append(seperator)
            Next

            CSV.AppendLine()
        Next

        Return CSV.ToString
    End Function

    ''' <summary>
    ''' src must not be Nothing, because Length is read unconditionally. Strings no longer than
    ''' length are returned unchanged.
    ''' </summary>
    Public Function MaxStringlength(src As String, length As Integer, Optional right As Boolean = False) As String
        If src.Length > length Then
            If right Then
                ' Reversing, taking the first characters and reversing back keeps the last length
                ' characters. For example, "ABCDEF" with length 3 gives "DEF".
                Return StrReverse(StrReverse(src).Substring(0, length))
            Else
                Return src.Substring(0, length)
            End If
        End If
        Return src
    End Function

    ''' <summary>
    ''' Each entry is name;alpha-2;alpha-3;numeric;tld;IOC;ISO 3166-2;UN/LOCODE, indexed by the
    ''' isocode enum. Several names, such as Deutschland and Germany, map to the same codes, and
    ''' some fields are empty.
    ''' </summary>
    Private ReadOnly isocodes() As String = {"Afghanistan;AF;AFG;4;.af;AFG;AF;AF",
    "Ägypten;EG;EGY;818;.eg;EGY;EG;EG",
    "Åland;AX;ALA;248;.ax;;;",
    "Albanien;AL;ALB;8;.al;ALB;AL;AL",
    "Algerien;DZ;DZA;12;.dz;ALG;DZ;DZ",
    "Amerikanisch-Samoa;AS;ASM;16;.as;ASA;AS;AS",
    "Amerikanische Jungferninseln;VI;VIR;850;.vi;ISV;VI;VI",
    "Andorra;AD;AND;20;.ad;AND;AD;AD",
    "Angola;AO;AGO;24;.ao;ANG;AO;AO",
    "Anguilla;AI;AIA;660;.ai;;AI;AI",
    "Antarktika;AQ;ATA;10;.aq;;AQ;AQ",
    "Antigua und Barbuda;AG;ATG;28;.ag;ANT;AG;AG",
    "Äquatorialguinea;GQ;GNQ;226;.gq;GEQ;GQ;GQ",
    "Argentinien;AR;ARG;32;.ar;ARG;AR;AR",
    "Armenien;AM;ARM;51;.am;ARM;AM;AM",
    "Aruba;AW;ABW;533;.aw;ARU;AW;AW",
    "Ascension;AC;ASC;;.ac;;;",
    "Aserbaidschan;AZ;AZE;31;.az;AZE;AZ;AZ",
    "Äthiopien;ET;ETH;231;.et;ETH;ET;ET",
    "Australien;AU;AUS;36;.au;AUS;AU;AU",
    "Bahamas;BS;BHS;44;.bs;BAH;BS;BS",
    "Bahrain;BH;BHR;48;.bh;BRN;BH;BH",
    "Bangladesch;BD;BGD;50;.bd;BAN;BD;BD",
    "Barbados;BB;BRB;52;.bb;BAR;BB;BB",
    "Belarus;BY;BLR;112;.by;BLR;BY;BY",
    "Belgien;BE;BEL;56;.be;BEL;BE;BE",
    "Belize;BZ;BLZ;84;.bz;BIZ;BZ;BZ",
    "Benin;BJ;BEN;204;.bj;BEN;BJ;BJ",
    "Bermuda;BM;BMU;60;.bm;BER;BM;BM",
    "Bhutan;BT;BTN;64;.bt;BHU;BT;BT",
    "Bolivien;BO;BOL;68;.bo;BOL;BO;BO",
    "Bonaire, Sint Eustatius und Saba (Niederlande);BQ;BES;535;;;BQ;",
    "Bosnien und Herzegowina;BA;BIH;70;.ba;BIH;BA;BA",
    "Botswana;BW;BWA;72;.bw;BOT;BW;BW",
    "Bouvetinsel;BV;BVT;74;.bv;;BV;",
    "Brasilien;BR;BRA;76;.br;BRA;BR;BR",
    "Britische Jungferninseln;VG;VGB;92;.vg;IVB;VG;VG",
    "Britisches Territorium im Indischen Ozean;IO;IOT;86;.io;;IO;IO",
    "Brunei Darussalam;BN;BRN;96;.bn;BRU;BN;BN",
    "Bulgarien;BG;BGR;100;.bg;BUL;BG;BG",
    "Burkina Faso;BF;BFA;854;.bf;BUR;BF;BF",
    "Burma (jetzt Myanmar);BU;BUR;104;.mm;;;",
    "Burundi;BI;BDI;108;.bi;BDI;BI;BI",
    "Ceuta, Melilla;EA[1];;;;;;",
    "Chile;CL;CHL;152;.cl;CHI;CL;CL",
    "China, Volksrepublik;CN;CHN;156;.cn;CHN;CN;CN",
    "Clipperton (reserviert für ITU);CP[1];CPT;;;;;",
    "Cookinseln;CK;COK;184;.ck;COK;CK;CK",
    "Costa Rica;CR;CRI;188;.cr;CRC;CR;CR",
    "Côte d´Ivoire (Elfenbeinküste);CI;CIV;384;.ci;CIV;CI;CI",
    "Curaçao;CW;CUW;531;.cw;;CW;",
    "Dänemark;DK;DNK;208;.dk;DEN;DK;DK",
    "Deutsche Demokratische Republik (historisch);DD;;;.dd;GDR;DD;DD",
    "Deutschland;DE;DEU;276;.de;GER;DE;DE",
    "Diego Garcia (reserviert für ITU);DG;DGA;;;;;",
    "Dominica;DM;DMA;212;.dm;DMA;DM;DM",
    "Dominikanische Republik;DO;DOM;214;.do;DOM;DO;DO",
    "Dschibuti;DJ;DJI;262;.dj;DJI;DJ;DJ",
    "Ecuador;EC;ECU;218;.ec;ECU;EC;EC",
    "El Salvador;SV;SLV;222;.sv;ESA;SV;SV",
    "England;GB;GBR;826;.uk;GBR;GB;GB",
    "Eritrea;ER;ERI;232;.er;ERI;ER;ER",
    "Estland;EE;EST;233;.ee;EST;EE;EE",
    "Europäische Gemeinschaft;CE;CEE;;;;;",
    "Europäische Union;EU;;;.eu;;;",
    "Falklandinseln;FK;FLK;238;.fk;;FK;FK",
    "Färöer;FO;FRO;234;.fo;FRO;FO;FO",
    "Fidschi;FJ;FJI;242;.fj;FIJ;FJ;FJ",
    "Finnland;FI;FIN;246;.fi;FIN;FI;FI",
    "Frankreich;FR;FRA;250;.fr;FRA;FR;FR",
    "France;FR;FRA;250;.fr;FRA;FR;FR",
    "France métropolitaine;FX;FXX;249;;;;",
    "Französisch-Guayana;GF;GUF;254;.gf;;GF;GF",
    "Französisch-Polynesien;PF;PYF;258;.pf;;PF;PF",
    "Französische Süd- und Antarktisgebiete;TF;ATF;260;.tf;;TF;",
    "Gabun;GA;GAB;266;.ga;GAB;GA;GA",
    "Gambia;GM;GMB;270;.gm;GAM;GM;GM",
    "Germany;DE;DEU;276;.de;GER;DE;DE",
    "Georgien;GE;GEO;268;.ge;GEO;GE;GE",
    "Ghana;GH;GHA;288;.gh;GHA;GH;GH",
    "Gibraltar;GI;GIB;292;.gi;;GI;GI",
    "Grenada;GD;GRD;308;.gd;GRN;GD;GD",
    "Griechenland;GR;GRC;300;.gr;GRE;GR;GR",
    "Grönland;GL;GRL;304;.gl;;GL;GL",
    "Großbritannien;GB;GBR;826;.uk;GBR;GB;GB",
    "Guadeloupe;GP;GLP;312;.gp;;GP;GP",
    "Guam;GU;GUM;316;.gu;GUM;GU;GU",
    "Guatemala;GT;GTM;320;.gt;GUA;GT;GT",
    "Guernsey (Kanalinsel);GG;GGY;831;.gg;;GG;",
    "Guinea;GN;GIN;324;.gn;GUI;GN;GN",
    "Guinea-Bissau;GW;GNB;624;.gw;GBS;GW;GW",
    "Guyana;GY;GUY;328;.gy;GUY;GY;GY",
    "Haiti;HT;HTI;332;.ht;HAI;HT;HT",
    "Heard und McDonaldinseln;HM;HMD;334;.hm;;HM;HM",
    "Honduras;HN;HND;340;.hn;HON;HN;HN",
    "Hongkong;HK;HKG;344;.hk;HKG;HK;HK",
    "Indien;IN;IND;356;.in;IND;IN;IN",
    "Indonesien;ID;IDN;360;.id;INA;ID;ID",
    "Insel Man;IM;IMN;833;.im;;IM;",
    "Irak;IQ;IRQ;368;.iq;IRQ;IQ;IQ",
    "Iran, Islamische Republik;IR;IRN;364;.ir;IRI;IR;IR",
    "Irland;IE;IRL;372;.ie;IRL;IE;IE",
    "Island;IS;ISL;352;.is;ISL;IS;IS",
    "Israel;IL;ISR;376;.il;ISR;IL;IL",
    "Italien;IT;ITA;380;.it;ITA;IT;IT",
    "Jamaika;JM;JAM;388;.jm;JAM;JM;JM",
    "Japan;JP;JPN;392;.jp;JPN;JP;JP",
    "Jemen;YE;YEM;887;.ye;YEM;YE;YE",
    "Jersey (Kanalinsel);JE;JEY;832;.je;;JE;",
    "Jordanien;JO;JOR;400;.jo;JOR;JO;JO",
    "Jugoslawien;YU;YUG;891;.yu;YUG;YU;",
    "Kaimaninseln;KY;CYM;136;.ky;CAY;KY;KY",
    "Kambodscha;KH;KHM;116;.kh;CAM;KH;KH",
    "Kamerun;CM;CMR;120;.cm;CMR;CM;CM",
    "Kanada;CA;CAN;124;.ca;CAN;CA;CA",
    "Kanarische Inseln;IC;;;;;;",
    "Kap Verde;CV;CPV;132;.cv;CPV;CV;CV",
    "Kasachstan;KZ;KAZ;398;.kz;KAZ;KZ;KZ",
    "Katar;QA;QAT;634;.qa;QAT;QA;QA",
    "Kenia;KE;KEN;404;.ke;KEN;KE;KE",
    "Kirgisistan;KG;KGZ;417;.kg;KGZ;KG;KG",
    "Kiribati;KI;KIR;296;.ki;KIR;KI;KI",
    "Kokosinseln;CC;CCK;166;.cc;;CC;CC",
    "Kolumbien;CO;COL;170;.co;COL;CO;CO",
    "Komoren;KM;COM;174;.km;COM;KM;KM",
    "Kongo, Demokratische Republik (ehem. Zaire);CD;COD;180;.cd;COD;CD;CD",
    "Republik Kongo;CG;COG;178;.cg;CGO;CG;CG",
    "Korea, Demokratische Volksrepublik (Nordkorea);KP;PRK;408;.kp;PRK;KP;KP",
    "Korea, Republik (Südkorea);KR;KOR;410;.kr;KOR;KR;KR",
    "Kosovo;;;;;;;",
    "Kroatien;HR;HRV;191;.hr;CRO;HR;HR",
    "Kuba;CU;CUB;192;.cu;CUB;CU;CU",
    "Kuwait;KW;KWT;414;.kw;KUW;KW;KW",
    "Laos, Demokratische Volksrepublik;LA;LAO;418;.la;LAO;LA;LA",
    "Lesotho;LS;LSO;426;.ls;LES;LS;LS",
    "Lettland;LV;LVA;428;.lv;LAT;LV;LV",
    "Libanon;LB;LBN;422;.lb;LIB;LB;LB",
    "Liberia;LR;LBR;430;.lr;LBR;LR;LR",
    "Libyen;LY;LBY;434;.ly;LBA;LY;LY",
    "Liechtenstein;LI;LIE;438;.li;LIE;LI;LI",
    "Litauen;LT;LTU;440;.lt;LTU;LT;LT",
    "Luxemburg;LU;LUX;442;.lu;LUX;LU;LU",
    "Macau;MO;MAC;446;.mo;;MO;MO",
    "Madagaskar;MG;MDG;450;.mg;MAD;MG;MG",
    "Malawi;MW;MWI;454;.mw;MAW;MW;MW",
    "Malaysia;MY;MYS;458;.my;MAS;MY;MY",
    "Malediven;MV;MDV;462;.mv;MDV;MV;MV",
    "Mali;ML;MLI;466;.ml;MLI;ML;ML",
    "Malta;MT;MLT;470;.mt;MLT;MT;MT",
    "Marokko;MA;MAR;504;.ma;MAR;MA;MA",
    "Marshallinseln;MH;MHL;584;.mh;MHL;MH;MH",
    "Martinique;MQ;MTQ;474;.mq;;MQ;MQ",
    "Mauretanien;MR;MRT;478;.mr;MTN;MR;MR",
    "Mauritius;MU;MUS;480;.mu;MRI;MU;MU",
    "Mayotte;YT;MYT;175;.yt;;YT;YT",
    "Mazedonien;MK;MKD;807;.mk;MKD;MK;MK",
    "Mexiko;MX;MEX;484;.mx;MEX;MX;MX",
    "Mikronesien;FM;FSM;583;.fm;FSM;FM;FM",
    "Moldawien (Republik Moldau);MD;MDA;498;.md;MDA;MD;MD",
    "Monaco;MC;MCO;492;.mc;MON;MC;MC",
    "Mongolei;MN;MNG;496;.mn;MGL;MN;MN",
    "Montenegro;ME;MNE;499;.me;MNE;ME;ME",
    "Montserrat;MS;MSR;500;.ms;;MS;MS",
    "Mosambik;MZ;MOZ;508;.mz;MOZ;MZ;MZ",
    "Myanmar (Burma);MM;MMR;104;.mm;MYA;MM;MM",
    "Namibia;NA;NAM;516;.na;NAM;NA;NA",
    "Nauru;NR;NRU;520;.nr;NRU;NR;NR",
    "Nepal;NP;NPL;524;.np;NEP;NP;NP",
    "Neukaledonien;NC;NCL;540;.nc;;NC;NC",
    "Neuseeland;NZ;NZL;554;.nz;NZL;NZ;NZ",
    "Neutrale Zone (Saudi-Arabien und Irak bis 1993);NT;NTZ;536;;;;",
    "Nicaragua;NI;NIC;558;.ni;NCA;NI;NI",
    "Niederlande;NL;NLD;528;.nl;NED;NL;NL",
    "Niederländische Antillen (ehemalig);AN;ANT;530;.an;AHO;AN;AN",
    "Niger;NE;NER;562;.ne;NIG;NE;NE",
    "Nigeria;NG;NGA;566;.ng;NGR;NG;NG",
    "Niue;NU;NIU;570;.nu;;NU;NU",
    "Nördliche Marianen;MP;MNP;580;.mp;;MP;MP",
    "Nordzypern;;;;;;;",
    "Norfolkinsel;NF;NFK;574;.nf;;NF;NF",
    "Norwegen;NO;NOR;578;.no;NOR;NO;NO",
    "Oman;OM;OMN;512;.om;OMA;OM;OM",
    "Österreich;AT;AUT;40;.at;AUT;AT;AT",
    "Osttimor (Timor-Leste);TL;TLS;626;.tl;TLS;TL;TL",
    "Pakistan;PK;PAK;586;.pk;PAK;PK;PK",
    "Staat Palästina;PS;PSE;275;.ps;PLE;PS;",
    "Palau;PW;PLW;585;.pw;PLW;PW;PW",
    "Panama;PA;PAN;591;.pa;PAN;PA;PA",
    "Papua-Neuguinea;PG;PNG;598;.pg;PNG;PG;PG",
    "Paraguay;PY;PRY;600;.py;PAR;PY;PY",
    "Peru;PE;PER;604;.pe;PER;PE;PE",
    "Philippinen;PH;PHL;608;.ph;PHI;PH;PH",
    "Pitcairninseln;PN;PCN;612;.pn;;PN;PN",
    "Polen;PL;POL;616;.pl;POL;PL;PL",
    "Portugal;PT;PRT;620;.pt;POR;PT;PT",
    "Puerto Rico;PR;PRI;630;.pr;PUR;PR;PR",
    "Réunion;RE;REU;638;.re;;RE;RE",
    "Ruanda;RW;RWA;646;.rw;RWA;RW;RW",
    "Rumänien;RO;ROU;642;.ro;ROU;RO;RO",
    "Russische Föderation;RU;RUS;643;.ru;RUS;RU;RU",
    "Salomonen;SB;SLB;90;.sb;SOL;SB;SB",
    "Saint-Barthélemy;BL;BLM;652;.bl;;BL;",
    "Saint-Martin (franz. Teil);MF;MAF;663;.mf;;MF;",
    "Sambia;ZM;ZMB;894;.zm;ZAM;ZM;ZM",
    "Samoa;WS;WSM;882;.ws;SAM;WS;WS",
    "San Marino;SM;SMR;674;.sm;SMR;SM;SM",
    "São Tomé und Príncipe;ST;STP;678;.st;STP;ST;ST",
    "Saudi-Arabien;SA;SAU;682;.sa;KSA;SA;SA",
    "Schweden;SE;SWE;752;.se;SWE;SE;SE",
    "Schweiz;CH;CHE;756;.ch;SUI;CH;CH",
    "Senegal;SN;SEN;686;.sn;SEN;SN;SN",
    "Serbien;RS;SRB;688;.rs;SRB;RS;RS",
    "Serbien und Montenegro;CS;SCG;891;.yu;SCG;CS;",
    "Seychellen;SC;SYC;690;.sc;SEY;SC;SC",
    "Sierra Leone;SL;SLE;694;.sl;SLE;SL;SL",
    "Simbabwe;ZW;ZWE;716;.zw;ZIM;ZW;ZW",
    "Singapur;SG;SGP;702;.sg;SIN;SG;SG",
    "Sint Maarten (niederl. Teil);SX;SXM;534;;;SX;",
    "Slowakei;SK;SVK;703;.sk;SVK;SK;SK",
    "Slowenien;SI;SVN;705;.si;SLO;SI;SI",
    "Somalia;SO;SOM;706;.so;SOM;SO;SO",
    "Spanien;ES;ESP;724;.es;ESP;ES;ES",
    "Sri Lanka;LK;LKA;144;.lk;SRI;LK;LK",
    "St. Helena;SH;SHN;654;.sh;;SH;SH",
    "St. Kitts und Nevis;KN;KNA;659;.kn;SKN;KN;KN",
    "St. Lucia;LC;LCA;662;.lc;LCA;LC;LC",
    "Saint-Pierre und Miquelon;PM;SPM;666;.pm;;PM;PM",
    "St. Vincent und die Grenadinen;VC;VCT;670;.vc;VIN;VC;VC",
    "Südafrika;ZA;ZAF;710;.za;RSA;ZA;ZA",
    "Sudan;SD;SDN;729;.sd;SUD;SD;SD",
    "Südgeorgien und die Südlichen Sandwichinseln;GS;SGS;239;.gs;;GS;GS",
    "Südsudan;SS;SSD;728;.ss;;SS;",
    "Suriname;SR;SUR;740;.sr;SUR;SR;SR",
    "Svalbard und Jan Mayen;SJ;SJM;744;.sj;;SJ;SJ",
    "Swasiland;SZ;SWZ;748;.sz;SWZ;SZ;SZ",
    "Syrien, Arabische Republik;SY;SYR;760;.sy;SYR;SY;SY",
    "Tadschikistan;TJ;TJK;762;.tj;TJK;TJ;TJ",
    "Republik China (Taiwan);TW;TWN;158;.tw;TPE;TW;TW",
    "Tansania, Vereinigte Republik;TZ;TZA;834;.tz;TAN;TZ;TZ",
    "Thailand;TH;THA;764;.th;THA;TH;TH",
    "Togo;TG;TGO;768;.tg;TOG;TG;TG",
    "Tokelau;TK;TKL;772;.tk;;TK;TK",
    "Tonga;TO;TON;776;.to;TGA;TO;TO",
    "Trinidad und Tobago;TT;TTO;780;.tt;TRI;TT;TT",
    "Tristan da Cunha;TA;TAA;;;;;",
    "Tschad;TD;TCD;148;.td;CHA;TD;TD",
    "Tschechien;CZ;CZE;203;.cz;CZE;CZ;CZ",
    "Tschechoslowakei;CS;CSK;200;.cs;TCH;CS;",
    "Tunesien;TN;TUN;788;.tn;TUN;TN;TN",
    "Türkei;TR;TUR;792;.tr;TUR;TR;TR",
    "Turkmenistan;TM;TKM;795;.tm;TKM;TM;TM",
    "Turks- und Caicosinseln;TC;TCA;796;.tc;;TC;TC",
    "Tuvalu;TV;TUV;798;.tv;TUV;TV;TV",
    "UdSSR;SU;SUN;810;.su;URS;;",
    "Uganda;UG;UGA;800;.ug;UGA;UG;UG",
    "Ukraine;UA;UKR;804;.ua;UKR;UA;UA",
    "Ungarn;HU;HUN;348;.hu;HUN;HU;HU",
    "United States Minor Outlying Islands;UM;UMI;581;.um;;UM;UM",
    "Uruguay;UY;URY;858;.uy;URU;UY;UY",
    "USA;US;USA;840;.us;USA;US;US",
    "Usbekistan;UZ;UZB;860;.uz;UZB;UZ;UZ",
    "Vanuatu;VU;VUT;548;.vu;VAN;VU;VU",
    "Vatikanstadt;VA;VAT;336;.va;;VA;VA",
    "Venezuela;VE;VEN;862;.ve;VEN;VE;VE",
    "Vereinigte Arabische Emirate;AE;ARE;784;.ae;UAE;AE;AE",
    "Vereinigte Staaten von Amerika;US;USA;840;.us;USA;US;US",
    "Vereinigtes Königreich Großbritannien und Nordirland;GB;GBR;826;.uk;GBR;GB;GB",
    "Vietnam;VN;VNM;704;.vn;VIE;VN;VN",
    "Wallis und Futuna;WF;WLF;876;.wf;;WF;WF",
    "Weihnachtsinsel;CX;CXR;162;.cx;;CX;CX",
    "Westsahara;EH;ESH;732;.eh;;EH;EH",
    "Zaire;ZR;ZAR;180;;;;",
    "Zentralafrikanische Republik;CF;CAF;140;.cf;CAF;CF;CF",
    "Zypern;CY;CYP;196;.cy;CYP;CY;CY"}
End Module
