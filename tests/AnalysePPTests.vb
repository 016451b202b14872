Imports System.IO
Imports Xunit

''' <summary>
''' Starts AnalysePP.exe with mono and six arguments, as the calling program does, in a temporary
''' folder holding stubs/CompteResultat.xml, and reads what the List &amp; Label stand-in wrote.
''' Needs an X display (xvfb-run), xdotool and xclip, and the CUPS queue ImprimanteTest.
''' </summary>
Public Class AnalysePPTests
    Implements IDisposable
    Private ReadOnly strDossier As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(strDossier)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CompteResultat.xml"), Path.Combine(strDossier, "CompteResultat.xml"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(strDossier, True)
    End Sub

    ' Starts AnalysePP in the temporary folder under a French culture, its output redirected.
    Private Function Lancer(ByVal ParamArray strArguments() As String) As Process
        Dim psInfo As New ProcessStartInfo("mono")
        psInfo.Arguments = "'" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AnalysePP.exe") & "' '" & String.Join("' '", strArguments) & "'"
        psInfo.WorkingDirectory = strDossier
        psInfo.UseShellExecute = False
        psInfo.RedirectStandardOutput = True
        psInfo.EnvironmentVariables("LANG") = "fr_FR.UTF-8"
        Return Process.Start(psInfo)
    End Function

    ' Waits for the program to end by itself and returns what it printed.
    Private Function Sortie(ByVal pAnalyse As Process) As String
        Dim tSortie As Task(Of String) = pAnalyse.StandardOutput.ReadToEndAsync()
        If Not pAnalyse.WaitForExit(20000) Then
            pAnalyse.Kill()
            Assert.Fail("AnalysePP did not end")
        End If
        Return tSortie.Result
    End Function

    ' Makes the project file with the designer (/d).
    Private Sub Designer(ByVal strProjet As String)
        Sortie(Lancer("CompteResultat.xml", strProjet, "/d", "/v1", "", "False"))
    End Sub

    Private Function Executer(ByVal strProgramme As String, ByVal strArguments As String) As String
        Dim psInfo As New ProcessStartInfo(strProgramme, strArguments)
        psInfo.UseShellExecute = False
        psInfo.RedirectStandardOutput = True
        Using pOutil As Process = Process.Start(psInfo)
            Dim strSortie As String = pOutil.StandardOutput.ReadToEnd()
            pOutil.WaitForExit()
            Return strSortie
        End Using
    End Function

    ' Answers the window whose title is strTitre with a key, once it is there.
    Private Sub Repondre(ByVal strTitre As String, ByVal strTouche As String)
        Executer("timeout", "20 xdotool search --sync --onlyvisible --name '^" & strTitre & "$' windowfocus --sync sleep 0.5 key " & strTouche)
    End Sub

    ' Copies the text of the message box titled strTitre (Ctrl+C), then closes it with OK.
    Private Function LireMessage(ByVal strTitre As String) As String
        Dim strTexte As String = ""
        Repondre(strTitre, "ctrl+c")
        For i As Integer = 1 To 20
            strTexte = Executer("timeout", "5 xclip -o -selection clipboard")
            If strTexte <> "" Then Exit For
            Threading.Thread.Sleep(250)
        Next
        Repondre(strTitre, "Return")
        Return strTexte
    End Function

    Private Sub VerifierRapport(ByVal strRapport As String)
        Assert.Contains("CptResultat.NomSociete: Societe Exemple", strRapport)
        ' "1234.56" in the XML is read under the French culture.
        Assert.Contains("CptResultat.TotalProfitPerteN: 1234,56", strRapport)
        Assert.Contains("ProfitPerte: 1; 70; Ventes; 7; 70; ; ; 5000,25;", strRapport)
        Assert.Contains("ProfitPerte: 1; 60; Achats;", strRapport)
        Assert.Contains("ProfitPerteDetail: 1; 701000; Ventes de produits; 70; 5000,25;", strRapport)
        Assert.Contains("ProfitPerteDetail: 1; 607000; Achats de marchandises; 60; -3765,69;", strRapport)
    End Sub

    <Fact>
    Public Sub Design_EcritLeProjetAvecLesChampsDesTroisTables()
        Designer("rapport.lst")

        Dim strProjet As String = File.ReadAllText(Path.Combine(strDossier, "rapport.lst"))
        Assert.StartsWith("CptResultat", strProjet)
        Assert.Contains("CptResultat.NomSociete", strProjet)
        Assert.Contains("CptResultat.TotalProfitPerteN_2", strProjet)
        Assert.Contains("ProfitPerte.CodeParent4", strProjet)
        Assert.Contains("ProfitPerteDetail.CodeParent", strProjet)
    End Sub

    <Fact>
    Public Sub Design_SansProfitPerteDetail_NOffrePasCetteListe()
        Dim strXML As String = Path.Combine(strDossier, "CompteResultat.xml")
        Dim xDoc As XDocument = XDocument.Load(strXML)
        xDoc.Root.Elements("ProfitPerteDetail").Remove()
        xDoc.Save(strXML)

        Designer("rapport.lst")

        Dim strProjet As String = File.ReadAllText(Path.Combine(strDossier, "rapport.lst"))
        Assert.Contains("ProfitPerte.Libelle", strProjet)
        Assert.DoesNotContain("ProfitPerteDetail", strProjet)
    End Sub

    <Fact>
    Public Sub Apercu_ImprimeLEnteteEtToutesLesLignes()
        Designer("rapport.lst")

        Dim strRapport As String = Sortie(Lancer("CompteResultat.xml", "rapport.lst", "/p", "/v2", "", "False"))

        Assert.StartsWith("Impression Compte Resultat" & vbLf & "Preview" & vbLf, strRapport)
        VerifierRapport(strRapport)
    End Sub

    <Fact>
    Public Sub ImpressionAvecDialogue_OK_Imprime()
        Designer("rapport.lst")

        Dim pAnalyse As Process = Lancer("CompteResultat.xml", "rapport.lst", "/p", "/v1", "", "False")
        Repondre("Impression Compte Resultat", "Return")

        VerifierRapport(Sortie(pAnalyse))
    End Sub

    <Fact>
    Public Sub ImpressionAvecDialogue_Annuler_NImprimeRienEtNeDitRien()
        Designer("rapport.lst")

        Dim pAnalyse As Process = Lancer("CompteResultat.xml", "rapport.lst", "/p", "/v1", "", "False")
        Repondre("Impression Compte Resultat", "Escape")

        ' A message box would keep the program from ending by itself.
        Assert.Equal("", Sortie(pAnalyse))
    End Sub

    <Fact>
    Public Sub ImpressionDirecte_ImprimeRectoVersoSurLImprimante()
        Designer("rapport.lst")

        Dim strRapport As String = Sortie(Lancer("CompteResultat.xml", "rapport.lst", "/p", "/v3", "ImprimanteTest", "True"))

        Assert.StartsWith("Impression Compte Resultat" & vbLf & "ImprimanteTest Horizontal" & vbLf, strRapport)
        VerifierRapport(strRapport)
    End Sub

    <Fact>
    Public Sub ExportPdf_ProduitLesDeuxFichiers()
        Directory.CreateDirectory(Path.Combine(strDossier, "C:\SC\"))
        Designer("C:\Zensadex-bilan\TestBilan.lst")
        Designer("rapport.lst")

        Assert.Equal("", Sortie(Lancer("CompteResultat.xml", "rapport.lst", "/p", "/v4", "", "False")))

        ' Under Mono, "C:\SC\" and "C:\SC" are two folders of the working folder.
        Dim strBilan As String = File.ReadAllText(Path.Combine(strDossier, "C:\SC\", "Bilan_01.pdf"))
        Dim strResultat As String = File.ReadAllText(Path.Combine(strDossier, "C:\SC", "Resultat.pdf"))
        Assert.StartsWith("pdf" & vbLf, strBilan)
        VerifierRapport(strBilan)
        Assert.StartsWith("PDF" & vbLf, strResultat)
        VerifierRapport(strResultat)
    End Sub

    <Fact>
    Public Sub TypeErrone_AfficheErreurParametre()
        Dim pAnalyse As Process = Lancer("CompteResultat.xml", "rapport.lst", "/x", "/v1", "", "False")

        Assert.Contains("Erreur Parametre !", LireMessage("AnalysePP"))
        Assert.Equal("", Sortie(pAnalyse))
    End Sub

    <Theory>
    <InlineData("/v2")>
    <InlineData("/v4")>
    Public Sub ImpressionDUnProjetManquant_AfficheLErreurDuMoteur(ByVal strVariante As String)
        ' For /v4, the first export (fixed project) succeeds and the second one lacks its project.
        Directory.CreateDirectory(Path.Combine(strDossier, "C:\SC\"))
        Designer("C:\Zensadex-bilan\TestBilan.lst")
        Dim pAnalyse As Process = Lancer("CompteResultat.xml", "manquant.lst", "/p", strVariante, "", "False")

        Assert.Contains("Erreur : Project file not found: manquant.lst", LireMessage("Erreur List & Labels"))
        Assert.Equal("", Sortie(pAnalyse))
    End Sub
End Class
