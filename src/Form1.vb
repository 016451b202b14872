Imports combit.ListLabel16
Imports System.Drawing.Printing

''' <summary>
''' Shows no screen of its own. Load reads the command line, runs one List &amp; Label action and
''' then closes the form.
''' </summary>
Public Class Form1
    Private strXML1 As String
    Private strDesign As String
    Private chrType As Char
    Private strValeur As String
    Private strImprimanteFormatFichier As String
    Private boolRectoVerso As Boolean
    Private strFormat As String

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        With My.Application.CommandLineArgs
            ' All six arguments are read whatever the mode, so design mode also needs six. A
            ' missing one throws ArgumentOutOfRangeException in Load. Order: XML file, project
            ' file, type, variant, printer name, duplex flag.
            strXML1 = .Item(0)
            strDesign = .Item(1)
            ' Takes only the second character of the argument, so "/d" gives "D" and "/p" gives
            ' "P". An argument shorter than two characters throws here.
            chrType = .Item(2).Substring(1, 1).ToUpper
            ' Drops the first character, so "/v3" gives "V3".
            strValeur = .Item(3).Substring(1).ToUpper
            strImprimanteFormatFichier = .Item(4)
            ' The string is converted to Boolean: "True" or "False" in any case, or a number where
            ' zero is False.
            boolRectoVerso = .Item(5)
        End With

        ' "D" opens the designer. "P" picks the output through the variant: V1 uses the print
        ' dialog, V2 the preview, V3 direct printing to a named printer, V4 the PDF export. Any
        ' other type or variant ends with an error message and closes the form.
        Select Case chrType
            Case "D"
                Print(chrType)

            Case "P"

                Select Case strValeur
                    Case "V1"
                        Print(chrType)

                    Case "V2"
                        PrintV2()

                    Case "V3"
                        PrintV3()

                    Case "V4"
                        PrintV4()

                    Case Else
                        MsgBox("Erreur Parametre !", MsgBoxStyle.OkOnly)
                        Me.Close()

                End Select

            Case Else
                MsgBox("Erreur Parametre !", MsgBoxStyle.OkOnly)
                Me.Close()
                Exit Sub

        End Select

    End Sub

    Private Sub Print(ByVal chrCommand As Char)
        'Cette procedure permet de previsualiser ou d' imprimer avec un
        'Format geré par l' Utilisateur

        Dim dsWork As New DataSet  'Le dataset de travail
        Dim dsRead As DataSet                     'Le dataset de lecture
        Dim l As New ListLabel
        l.LicensingInfo = "YOUR_LICENSING_INFO"

        dsRead = New DataSet
        ' Table names in dsRead come from the XML element names. The checks below look for exactly
        ' "CptResultat", "ProfitPerte" and "ProfitPerteDetail".
        dsRead.ReadXml(strXML1)

        If Not (IsNothing(dsRead.Tables("CptResultat"))) Then
            dsWork.Tables.Add(CreateEntete(dsRead))
        End If
        If Not (IsNothing(dsRead.Tables("ProfitPerte"))) Then
            dsWork.Tables.Add(CreateProfitPerte(dsRead))
            ' The header table must already be in dsWork. If the XML has ProfitPerte but no
            ' CptResultat, Tables("CptResultat") returns Nothing here.
            dsWork.Relations.Add("RelResultatProfitPerte", dsWork.Tables("CptResultat").Columns(0), dsWork.Tables("ProfitPerte").Columns(0))
        End If
        If Not (IsNothing(dsRead.Tables("ProfitPerteDetail"))) Then
            dsWork.Tables.Add(CreateProfitPerteDetail(dsRead))
            dsWork.Relations.Add("RelResultatProfitPerteDetail", dsWork.Tables("CptResultat").Columns(0), dsWork.Tables("ProfitPerteDetail").Columns(0))
        End If

        Select Case chrCommand
            Case "D"
                Try
                    l.AutoFileAlsoNew = True
                    l.AdvancedDataBinding = True
                    ' The CptResultat row is offered as fields. ProfitPerte and ProfitPerteDetail
                    ' are reached as lists through the two relations.
                    l.AutoMasterMode = LlAutoMasterMode.AsFields
                    ' The data member name must match the header table's name set in CreateEntete.
                    l.SetDataBinding(dsWork, "CptResultat")
                    ' The project file from the second argument is opened in the designer with
                    ' this binding.
                    l.Design("CptResultat", LlProject.List, strDesign, False)
                Catch ex As Exception
                    MsgBox("Erreur : " & ex.Message, MsgBoxStyle.Exclamation, "Erreur List & Labels")
                End Try
                ' The form closes after the designer returns, whether or not an error was shown.
                Me.Close()

            Case "P"
                Try
                    l.AutoFileAlsoNew = True
                    l.AdvancedDataBinding = True
                    l.AutoMasterMode = LlAutoMasterMode.AsFields
                    l.SetDataBinding(dsWork, "CptResultat")
                    ' The last argument is the XML file's folder, including the trailing
                    ' backslash. For "C:\data\cr.xml", LastIndexOf gives 7 and Mid keeps 8
                    ' characters, giving "C:\data\". A path with no backslash gives an empty
                    ' string.
                    l.Print(LlProject.List, strDesign, False, LlPrintMode.MultipleJobs, LlBoxType.NormalMeter, "Impression Compte Resultat", True, Mid(strXML1, 1, strXML1.LastIndexOf("\") + 1))
                Catch ex As Exception
                    'Si l' utilisateur appuie sur "Annuler" dans la box
                    'd' impression de LL, une erreur de type "User aborted" est 
                    'Envoyee, on ne doit pas l' afficher
                    If ex.Message <> "User aborted - The user aborted the current action." Then
                        ' The abort check compares the whole message text exactly. Any other
                        ' wording, including that of a cancel, is shown to the user.
                        MsgBox("Erreur : " & ex.Message, MsgBoxStyle.Exclamation, "Erreur List & Labels")
                    End If
                End Try
                Me.Close()
        End Select

    End Sub

    Private Sub PrintV2()
        'Cette procedure permet d' imprimer directement sans afficher la box d' impression
        'elle recupere l' imprimante et le format de papier gérés par le formulaire de 
        'configuration d' impression

        Dim dsWork As New DataSet  'Le dataset de travail
        Dim dsRead As DataSet                     'Le dataset de lecture
        Dim l As New ListLabel
        l.LicensingInfo = "YOUR_LICENSING_INFO"

        dsRead = New DataSet
        dsRead.ReadXml(strXML1)

        If Not (IsNothing(dsRead.Tables("CptResultat"))) Then
            dsWork.Tables.Add(CreateEntete(dsRead))
        End If
        If Not (IsNothing(dsRead.Tables("ProfitPerte"))) Then
            dsWork.Tables.Add(CreateProfitPerte(dsRead))
            dsWork.Relations.Add("RelResultatProfitPerte", dsWork.Tables("CptResultat").Columns(0), dsWork.Tables("ProfitPerte").Columns(0))
        End If
        If Not (IsNothing(dsRead.Tables("ProfitPerteDetail"))) Then
            dsWork.Tables.Add(CreateProfitPerteDetail(dsRead))
            dsWork.Relations.Add("RelResultatProfitPerteDetail", dsWork.Tables("CptResultat").Columns(0), dsWork.Tables("ProfitPerteDetail").Columns(0))
        End If
        Try
            l.AutoFileAlsoNew = True
            l.AdvancedDataBinding = True
            l.AutoMasterMode = LlAutoMasterMode.AsFields
            l.SetDataBinding(dsWork, "CptResultat")
            ' Opens the preview without the print options dialog. It uses the same data binding
            ' and working folder as Print.
            l.Print(LlProject.List, strDesign, False, LlPrintMode.Preview, LlBoxType.NormalMeter, "Impression Compte Resultat", False, Mid(strXML1, 1, strXML1.LastIndexOf("\") + 1))

        Catch ex As Exception
            'Si l' utilisateur appuie sur "Annuler" dans la box
            'd' impression de LL, une erreur de type "User aborted" est 
            'Envoyee, on ne doit pas l' afficher
            If ex.Message <> "User aborted - The user aborted the current action." Then
                MsgBox("Erreur : " & ex.Message, MsgBoxStyle.Exclamation, "Erreur List & Labels")
            End If
        End Try
        Me.Close()
    End Sub

    Private Sub PrintV3()
        'Cette procedure permet d' imprimer directement sans afficher la box d' impression
        'elle recupere l' imprimante et le format de papier gérés par le formulaire de 
        'configuration d' impression

        Dim dsWork As New DataSet  'Le dataset de travail
        Dim dsRead As DataSet                     'Le dataset de lecture
        Dim l As New ListLabel
        l.LicensingInfo = "YOUR_LICENSING_INFO"

        dsRead = New DataSet
        dsRead.ReadXml(strXML1)

        If Not (IsNothing(dsRead.Tables("CptResultat"))) Then
            dsWork.Tables.Add(CreateEntete(dsRead))
        End If
        If Not (IsNothing(dsRead.Tables("ProfitPerte"))) Then
            dsWork.Tables.Add(CreateProfitPerte(dsRead))
            dsWork.Relations.Add("RelResultatProfitPerte", dsWork.Tables("CptResultat").Columns(0), dsWork.Tables("ProfitPerte").Columns(0))
        End If
        If Not (IsNothing(dsRead.Tables("ProfitPerteDetail"))) Then
            dsWork.Tables.Add(CreateProfitPerteDetail(dsRead))
            dsWork.Relations.Add("RelResultatProfitPerteDetail", dsWork.Tables("CptResultat").Columns(0), dsWork.Tables("ProfitPerteDetail").Columns(0))
        End If
        Try
            'Ces lignes sont nécessaires pour pouvoir imprimer en recto-verso
            Dim objImprimante As New PrinterSettings
            ' The printer name comes from the fifth argument.
            objImprimante.PrinterName = strImprimanteFormatFichier
            ' The sixth argument chooses double-sided or single-sided output.
            If boolRectoVerso = True Then
                objImprimante.Duplex = Duplex.Horizontal
            Else
                objImprimante.Duplex = Duplex.Simplex
            End If

            l.AutoFileAlsoNew = True
            l.AdvancedDataBinding = True
            l.AutoMasterMode = LlAutoMasterMode.AsFields
            l.SetDataBinding(dsWork, "CptResultat")
            'Cette fonction necessaire pour definir l' imprimante dans l' objet printing
            'du compte resultat
            l.Core.LlSetPrinterInPrinterFile(LlProject.List, strDesign, objImprimante)
            ' Runs after LlSetPrinterInPrinterFile, so the project's printer file already names
            ' the chosen printer and duplex mode when the job starts. Normal mode with the dialog
            ' turned off sends the job straight to that printer.
            l.Print(LlProject.List, strDesign, False, LlPrintMode.Normal, LlBoxType.NormalMeter, "Impression Compte Resultat", False, Mid(strXML1, 1, strXML1.LastIndexOf("\") + 1))

        Catch ex As Exception
            'Si l' utilisateur appuie sur "Annuler" dans la box
            'd' impression de LL, une erreur de type "User aborted" est 
            'Envoyee, on ne doit pas l' afficher
            If ex.Message <> "User aborted - The user aborted the current action." Then
                MsgBox("Erreur : " & ex.Message, MsgBoxStyle.Exclamation, "Erreur List & Labels")
            End If
        End Try
        Me.Close()
    End Sub

    Private Sub PrintV4()
        'Cette procedure permet d' imprimer directement sans afficher la box d' impression
        'elle recupere l' imprimante et le format de papier gérés par le formulaire de 
        'configuration d' impression
        Dim l As New ListLabel
        Dim dsWork As New DataSet  'Le dataset de travail
        Dim dsRead As DataSet                     'Le dataset de lecture

        dsRead = New DataSet
        dsRead.ReadXml(strXML1)

        If Not (IsNothing(dsRead.Tables("CptResultat"))) Then
            dsWork.Tables.Add(CreateEntete(dsRead))
        End If
        If Not (IsNothing(dsRead.Tables("ProfitPerte"))) Then
            dsWork.Tables.Add(CreateProfitPerte(dsRead))
            dsWork.Relations.Add("RelResultatProfitPerte", dsWork.Tables("CptResultat").Columns(0), dsWork.Tables("ProfitPerte").Columns(0))
        End If
        If Not (IsNothing(dsRead.Tables("ProfitPerteDetail"))) Then
            dsWork.Tables.Add(CreateProfitPerteDetail(dsRead))
            dsWork.Relations.Add("RelResultatProfitPerteDetail", dsWork.Tables("CptResultat").Columns(0), dsWork.Tables("ProfitPerteDetail").Columns(0))
        End If

        Dim strPathResultat As String = "C:\SC\"

        Try
            If My.Computer.FileSystem.DirectoryExists(strPathResultat) = True Then
                l.LicensingInfo = "YOUR_LICENSING_INFO"
                l.AdvancedDataBinding = True
                l.AutoMasterMode = LlAutoMasterMode.AsFields
                l.SetDataBinding(dsWork, "CptResultat")
                l.ExportOptions.Clear()
                l.AutoProjectType = LlProject.List
                l.AutoProjectFile = "C:\Zensadex-bilan\TestBilan.lst"
                l.AutoDestination = LlPrintMode.Export
                ' definition des options d export en utilisant les noms de cles
                l.ExportOptions.Add("Export.Target", "pdf")
                l.ExportOptions.Add("Export.File", "Bilan_01.pdf")
                l.ExportOptions.Add("Export.Path", strPathResultat)
                l.ExportOptions.Add("Export.Quiet", "1")
                l.AutoShowPrintOptions = False ' avoid that an Options dialog could possibly popup (since Printing is done without showing boxes)
                l.AutoShowSelectFile = False
                l.Print()
            End If

        Catch ex As Exception
            'Si l' utilisateur appuie sur "Annuler" dans la box
            'd' impression de LL, une erreur de type "User aborted" est 
            'Envoyee, on ne doit pas l' afficher
            If ex.Message <> "User aborted - The user aborted the current action." Then
                MsgBox("Erreur : " & ex.Message, MsgBoxStyle.Exclamation, "Erreur List & Labels")
            End If
        End Try


        l = New ListLabel
        l.LicensingInfo = "YOUR_LICENSING_INFO"
        l.AdvancedDataBinding = True
        l.AutoMasterMode = LlAutoMasterMode.AsFields
        l.SetDataBinding(dsWork, "CptResultat")
        If My.Computer.FileSystem.DirectoryExists(strPathResultat) = True Then
            l.AutoProjectType = LlProject.List
            l.AutoProjectFile = strDesign
            l.AutoDestination = LlPrintMode.Export
            l.ExportOptions.Clear()
            l.ExportOptions.Add("Export.Target", "PDF")
            l.ExportOptions.Add("Export.File", "Resultat.pdf")
            l.ExportOptions.Add("Export.Path", "C:\SC")
            l.ExportOptions.Add("Export.Quiet", "1")
            l.AutoShowPrintOptions = False
            l.AutoShowSelectFile = False
            Try
                l.Print()
            Catch ex As Exception
                MsgBox("Erreur : " & ex.Message, MsgBoxStyle.Exclamation, "Erreur List & Labels")
            End Try
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Copies the header data into a typed table. Text amounts are converted to Decimal and every
    ''' row is given the key 1.
    ''' </summary>
    Private Function CreateEntete(ByVal dsRead As DataSet) As DataTable
        '-------------------------------------------------------------------------------------
        'Cette procedure remplie le dataset a partir des données du dataset de lecture
        'elle regroupe toutes les donnees à concerver
        '-------------------------------------------------------------------------------------

        Dim tResultat As DataTable       'Contiendra les informations affichees sur le compte resultat
        Dim cEnteteID_Resultat, cEnteteCodeDevise, cEnteteNomSociete, cEnteteAdresseSoc1,
        cEnteteAdresseSoc2, cEnteteAdresseSoc3, cEnteteNumeroFiscal, cEnteteRegistreCom, cEnteteLicenceSociete As DataColumn

        Dim rResultat As DataRow         'Contiendra les informations affichees sur le compte resultat
        Dim rRead As DataRow                          'Le datarow du dataset de lecture
        ' The table name is the key used by SetDataBinding and by the relation lookups in the
        ' print methods.
        tResultat = New DataTable("CptResultat")
        'Definition de la colonne ID_Resultat
        cEnteteID_Resultat = New DataColumn("ID_Resultat", GetType(Integer))
        cEnteteID_Resultat.AllowDBNull = False
        cEnteteID_Resultat.AutoIncrement = True
        ' Added first so that it is Columns(0), the column both relations join on. Adding another
        ' column before it would change the join.
        tResultat.Columns.Add(cEnteteID_Resultat)

        'Définition de la colonne CodeDevise
        cEnteteCodeDevise = New DataColumn("CodeDevise", GetType(String))
        tResultat.Columns.Add(cEnteteCodeDevise)

        'Définition des colones N / N-1 / N-2
        With tResultat
            .Columns.Add("PeriodeN", GetType(String)).DefaultValue = ""
            .Columns.Add("PeriodeN_1", GetType(String)).DefaultValue = ""
            .Columns.Add("PeriodeN_2", GetType(String)).DefaultValue = ""

            .Columns.Add("TotalProfitPerteN", GetType(Decimal)).DefaultValue = 0 '=> Résultat Net
            .Columns.Add("TotalProfitPerteN_1", GetType(Decimal)).DefaultValue = 0
            .Columns.Add("TotalProfitPerteN_2", GetType(Decimal)).DefaultValue = 0

            .Columns.Add("OptCalcPourcentage", GetType(Integer)).DefaultValue = 0
        End With

        'Informations sur la societe
        cEnteteNomSociete = New DataColumn("NomSociete", GetType(String))
        tResultat.Columns.Add(cEnteteNomSociete)

        cEnteteAdresseSoc1 = New DataColumn("AdresseSoc1", GetType(String))
        tResultat.Columns.Add(cEnteteAdresseSoc1)

        cEnteteAdresseSoc2 = New DataColumn("AdresseSoc2", GetType(String))
        tResultat.Columns.Add(cEnteteAdresseSoc2)

        cEnteteAdresseSoc3 = New DataColumn("AdresseSoc3", GetType(String))
        tResultat.Columns.Add(cEnteteAdresseSoc3)

        cEnteteNumeroFiscal = New DataColumn("NumeroFiscal", GetType(String))
        tResultat.Columns.Add(cEnteteNumeroFiscal)

        cEnteteRegistreCom = New DataColumn("RegistreCom", GetType(String))
        tResultat.Columns.Add(cEnteteRegistreCom)

        cEnteteLicenceSociete = New DataColumn("LicenceSociete", GetType(String))
        tResultat.Columns.Add(cEnteteLicenceSociete)

        'A concerver  pour la creation du DataSet a retourner
        For Each rRead In dsRead.Tables("CptResultat").Rows
            rResultat = tResultat.NewRow

            ' Every header row gets the fixed key 1, which overrides AutoIncrement. This is the
            ' same key written into every ProfitPerte and ProfitPerteDetail row. Relations.Add
            ' puts a unique constraint on this column, so the XML may hold at most one CptResultat
            ' row once a detail table is related.
            rResultat("ID_Resultat") = 1
            rResultat("CodeDevise") = rRead("CodeDevise")

            rResultat("PeriodeN") = rRead("PeriodeN")
            rResultat("PeriodeN_1") = rRead("PeriodeN_1")
            rResultat("PeriodeN_2") = rRead("PeriodeN_2")

            ' Without a schema in the file, ReadXml reads every value as a String with a point as
            ' the decimal mark. The point is turned into a comma before the Decimal column
            ' converts the text, and that conversion uses the table's culture. For example,
            ' "1234.56" becomes "1234,56", so a culture whose decimal separator is a comma is
            ' assumed. Every source row must carry these elements; a missing value cannot pass
            ' through Replace as a String.
            rResultat("TotalProfitPerteN") = Replace(rRead("TotalProfitPerteN"), ".", ",")
            rResultat("TotalProfitPerteN_1") = Replace(rRead("TotalProfitPerteN_1"), ".", ",")
            rResultat("TotalProfitPerteN_2") = Replace(rRead("TotalProfitPerteN_2"), ".", ",")

            rResultat("NomSociete") = rRead("NomSociete")
            rResultat("AdresseSoc1") = rRead("AdresseSoc1")
            rResultat("AdresseSoc2") = rRead("AdresseSoc2")
            rResultat("AdresseSoc3") = rRead("AdresseSoc3")
            rResultat("NumeroFiscal") = rRead("NumeroFiscal")
            rResultat("RegistreCom") = rRead("RegistreCom")
            rResultat("LicenceSociete") = rRead("LicenceSociete")

            ' The text from the XML is converted by the Integer column, so it must hold a whole
            ' number.
            rResultat("OptCalcPourcentage") = rRead("OptCalcPourcentage")

            tResultat.Rows.Add(rResultat)
        Next

        CreateEntete = tResultat
    End Function


    ''' <summary>
    ''' Builds the typed ProfitPerte table from the rows read. It keeps the four parent codes and
    ''' the three periods of balances and percentages.
    ''' </summary>
    Private Function CreateProfitPerte(ByVal dsRead As DataSet) As DataTable
        '-------------------------------------------------------------------------------------
        'Cette procedure remplie le dataset a partir des données du dataset de lecture
        'elle regroupe toutes les donnees à concerver
        '-------------------------------------------------------------------------------------

        Dim tDetailsTotaux As DataTable       'Contiendra les informations affichees sur le compte resultat
        Dim cProfitPerteID_Resultat, cProfitPerteCode, cProfitPerteLibelle, cProfitPerteCodeParent1,
        cProfitPerteCodeParent2, cProfitPerteCodeParent3, cProfitPerteCodeParent4, cProfitPerteNiveau As DataColumn

        Dim rDetailsTotaux As DataRow         'Contiendra les informations affichees sur le compte resultat
        Dim rRead As DataRow                          'Le datarow du dataset de lecture
        ' The name is looked up by the print methods when adding the relation to the header.
        tDetailsTotaux = New DataTable("ProfitPerte")

        'Cette colonne est à concerver pour chaque dataset
        'Definition de la colonne ID_Resultat
        cProfitPerteID_Resultat = New DataColumn("ID_Resultat", GetType(Integer))
        ' Must stay the first column, since the relation joins on Columns(0).
        tDetailsTotaux.Columns.Add(cProfitPerteID_Resultat)

        'A concerver  pour la creation du DataSet a retourner
        ' Creation des colonnes de la table
        cProfitPerteCode = New DataColumn("Code", GetType(String))
        tDetailsTotaux.Columns.Add(cProfitPerteCode)

        cProfitPerteLibelle = New DataColumn("Libelle", GetType(String))
        tDetailsTotaux.Columns.Add(cProfitPerteLibelle)

        cProfitPerteCodeParent1 = New DataColumn("CodeParent1", GetType(String))
        tDetailsTotaux.Columns.Add(cProfitPerteCodeParent1)

        cProfitPerteCodeParent2 = New DataColumn("CodeParent2", GetType(String))
        tDetailsTotaux.Columns.Add(cProfitPerteCodeParent2)

        cProfitPerteCodeParent3 = New DataColumn("CodeParent3", GetType(String))
        tDetailsTotaux.Columns.Add(cProfitPerteCodeParent3)

        cProfitPerteCodeParent4 = New DataColumn("CodeParent4", GetType(String))
        tDetailsTotaux.Columns.Add(cProfitPerteCodeParent4)

        'Pour chaque périodes definies sur 3 années, une colonne est ajoutée
        With tDetailsTotaux
            .Columns.Add("SoldeN", GetType(Decimal)).DefaultValue = 0
            .Columns.Add("SoldeN_1", GetType(Decimal)).DefaultValue = 0
            .Columns.Add("SoldeN_2", GetType(Decimal)).DefaultValue = 0

            .Columns.Add("PourcentN", GetType(Decimal)).DefaultValue = 0
            .Columns.Add("PourcentN_1", GetType(Decimal)).DefaultValue = 0
            .Columns.Add("PourcentN_2", GetType(Decimal)).DefaultValue = 0
            .Columns.Add("IsDataLine", GetType(Integer)).DefaultValue = 0
        End With

        cProfitPerteNiveau = New DataColumn("Niveau", GetType(Integer))
        tDetailsTotaux.Columns.Add(cProfitPerteNiveau)

        'A concerver  pour la creation du DataSet a retourner
        For Each rRead In dsRead.Tables("ProfitPerte").Rows
            rDetailsTotaux = tDetailsTotaux.NewRow

            ' This fixed key ties each line to the single header row with ID 1.
            rDetailsTotaux("ID_Resultat") = 1
            rDetailsTotaux("Code") = rRead("Code")
            rDetailsTotaux("Libelle") = rRead("Libelle")
            rDetailsTotaux("CodeParent1") = rRead("CodeParent1")
            rDetailsTotaux("CodeParent2") = rRead("CodeParent2")
            rDetailsTotaux("CodeParent3") = rRead("CodeParent3")
            rDetailsTotaux("CodeParent4") = rRead("CodeParent4")
            ' These are the same conversions as in the header: the point becomes a comma before
            ' the Decimal column parses the text.
            rDetailsTotaux("SoldeN") = Replace(rRead("SoldeN"), ".", ",")
            rDetailsTotaux("SoldeN_1") = Replace(rRead("SoldeN_1"), ".", ",")
            rDetailsTotaux("SoldeN_2") = Replace(rRead("SoldeN_2"), ".", ",")
            rDetailsTotaux("PourcentN") = Replace(rRead("PourcentN"), ".", ",")
            rDetailsTotaux("PourcentN_1") = Replace(rRead("PourcentN_1"), ".", ",")
            rDetailsTotaux("PourcentN_2") = Replace(rRead("PourcentN_2"), ".", ",")
            ' Niveau and IsDataLine arrive as text and are converted by their Integer columns.
            rDetailsTotaux("Niveau") = rRead("Niveau")
            rDetailsTotaux("IsDataLine") = rRead("IsDataLine")
            tDetailsTotaux.Rows.Add(rDetailsTotaux)
        Next

        CreateProfitPerte = tDetailsTotaux
    End Function

    ''' <summary>
    ''' Builds the typed ProfitPerteDetail table. It has one parent code per line and the same
    ''' period columns as ProfitPerte.
    ''' </summary>
    Private Function CreateProfitPerteDetail(ByVal dsRead As DataSet) As DataTable
        '-------------------------------------------------------------------------------------
        'Cette procedure remplie le dataset a partir des données du dataset de lecture
        'elle regroupe toutes les donnees à concerver
        '-------------------------------------------------------------------------------------

        Dim tDetails As DataTable       'Contiendra les informations affichees sur le compte resultat
        Dim cProfitPerteDetailID_Resultat, cProfitPerteDetailCode, cProfitPerteDetailLibelle, cProfitPerteDetailCodeParent,
        cProfitPerteDetailNiveau As DataColumn

        Dim rDetails As DataRow         'Contiendra les informations affichees sur le compte resultat
        Dim rRead As DataRow                          'Le datarow du dataset de lecture
        ' The name is looked up by the print methods when adding the relation to the header.
        tDetails = New DataTable("ProfitPerteDetail")

        'Cette colonne est à concerver pour chaque dataset
        'Definition de la colonne ID_Resultat
        cProfitPerteDetailID_Resultat = New DataColumn("ID_Resultat", GetType(Integer))
        ' Must stay the first column, since the relation joins on Columns(0).
        tDetails.Columns.Add(cProfitPerteDetailID_Resultat)

        'A concerver  pour la creation du DataSet a retourner
        ' Creation des colonnes de la table
        cProfitPerteDetailCode = New DataColumn("Code", GetType(String))
        tDetails.Columns.Add(cProfitPerteDetailCode)

        cProfitPerteDetailLibelle = New DataColumn("Libelle", GetType(String))
        tDetails.Columns.Add(cProfitPerteDetailLibelle)

        cProfitPerteDetailCodeParent = New DataColumn("CodeParent", GetType(String))
        tDetails.Columns.Add(cProfitPerteDetailCodeParent)

        'Pour chaque périodes definies sur 3 années, une colonne est ajoutée
        With tDetails
            .Columns.Add("SoldeN", GetType(Decimal)).DefaultValue = 0
            .Columns.Add("SoldeN_1", GetType(Decimal)).DefaultValue = 0
            .Columns.Add("SoldeN_2", GetType(Decimal)).DefaultValue = 0

            .Columns.Add("PourcentN", GetType(Decimal)).DefaultValue = 0
            .Columns.Add("PourcentN_1", GetType(Decimal)).DefaultValue = 0
            .Columns.Add("PourcentN_2", GetType(Decimal)).DefaultValue = 0
            .Columns.Add("IsDataLine", GetType(Integer)).DefaultValue = 0

        End With

        cProfitPerteDetailNiveau = New DataColumn("Niveau", GetType(Integer))
        tDetails.Columns.Add(cProfitPerteDetailNiveau)

        'A concerver  pour la creation du DataSet a retourner
        For Each rRead In dsRead.Tables("ProfitPerteDetail").Rows
            rDetails = tDetails.NewRow

            ' This fixed key ties each line to the single header row with ID 1.
            rDetails("ID_Resultat") = 1
            rDetails("Code") = rRead("Code")
            rDetails("Libelle") = rRead("Libelle")
            rDetails("CodeParent") = rRead("CodeParent")
            ' These are the same conversions as in the header: the point becomes a comma before
            ' the Decimal column parses the text.
            rDetails("SoldeN") = Replace(rRead("SoldeN"), ".", ",")
            rDetails("SoldeN_1") = Replace(rRead("SoldeN_1"), ".", ",")
            rDetails("SoldeN_2") = Replace(rRead("SoldeN_2"), ".", ",")
            rDetails("PourcentN") = Replace(rRead("PourcentN"), ".", ",")
            rDetails("PourcentN_1") = Replace(rRead("PourcentN_1"), ".", ",")
            rDetails("PourcentN_2") = Replace(rRead("PourcentN_2"), ".", ",")
            rDetails("Niveau") = rRead("Niveau")
            rDetails("IsDataLine") = rRead("IsDataLine")
            tDetails.Rows.Add(rDetails)
        Next

        CreateProfitPerteDetail = tDetails
    End Function

End Class
