' Stand-in for the List & Label 16 reporting engine, which can't be had here. It has no designer
' window and no printer driver: the designer writes the fields and lists of its data binding into
' the project file, and a print writes the report as text, to standard output or to the export file.
Imports System.Drawing.Printing
Imports System.IO
Imports System.Windows.Forms

Public Class ListLabel
    Private dsBinding As DataSet
    Private strMember As String

    Public Property LicensingInfo As String
    Public Property AutoFileAlsoNew As Boolean
    Public Property AdvancedDataBinding As Boolean
    Public Property AutoMasterMode As LlAutoMasterMode
    Public Property AutoProjectType As LlProject
    Public Property AutoProjectFile As String
    Public Property AutoDestination As LlPrintMode
    Public Property AutoShowPrintOptions As Boolean
    Public Property AutoShowSelectFile As Boolean
    Public ReadOnly Property ExportOptions As New Dictionary(Of String, String)
    Public ReadOnly Property Core As New LlCore

    Public Sub SetDataBinding(ByVal dataSource As Object, ByVal dataMember As String)
        dsBinding = dataSource
        strMember = dataMember
    End Sub

    ''' <summary>
    ''' Writes the project file: the title, then every field of the member table and every column
    ''' of the lists that its relations hang under it.
    ''' </summary>
    Public Sub Design(ByVal title As String, ByVal projectType As LlProject, ByVal file As String, ByVal showFileSelect As Boolean)
        Dim lstLignes As New List(Of String)
        Dim tMaitre As DataTable = dsBinding.Tables(strMember)

        lstLignes.Add(title)
        For Each cColonne As DataColumn In tMaitre.Columns
            lstLignes.Add(tMaitre.TableName & "." & cColonne.ColumnName)
        Next
        For Each relListe As DataRelation In tMaitre.ChildRelations
            For Each cColonne As DataColumn In relListe.ChildTable.Columns
                lstLignes.Add(relListe.ChildTable.TableName & "." & cColonne.ColumnName)
            Next
        Next
        System.IO.File.WriteAllLines(file, lstLignes)
    End Sub

    ''' <summary>
    ''' Prints the report to standard output, after the print options dialog when asked for.
    ''' </summary>
    Public Sub Print(ByVal projectType As LlProject, ByVal file As String, ByVal showFileSelect As Boolean, ByVal mode As LlPrintMode,
                     ByVal boxType As LlBoxType, ByVal title As String, ByVal showPrintOptions As Boolean, ByVal tempPath As String)
        Dim strDestination As String

        VerifierProjet(file)
        If showPrintOptions AndAlso MessageBox.Show("Print " & file & "?", title, MessageBoxButtons.OKCancel) <> DialogResult.OK Then
            Throw New Exception("User aborted - The user aborted the current action.")
        End If

        If mode = LlPrintMode.Preview Then
            strDestination = "Preview"
        ElseIf System.IO.File.Exists(Core.FichierImprimante(file)) Then
            strDestination = String.Join(" ", System.IO.File.ReadAllLines(Core.FichierImprimante(file)))
        Else
            Dim objImprimante As New PrinterSettings
            strDestination = objImprimante.PrinterName & " " & objImprimante.Duplex.ToString
        End If

        Console.Out.WriteLine(title)
        Console.Out.WriteLine(strDestination)
        EcrireRapport(Console.Out)
        Console.Out.Flush()
    End Sub

    ''' <summary>
    ''' Exports the report of AutoProjectFile to the file that the export options name.
    ''' </summary>
    Public Sub Print()
        Dim strDossier As String = ExportOptions("Export.Path")

        VerifierProjet(AutoProjectFile)
        Directory.CreateDirectory(strDossier)
        Using wExport As New StreamWriter(Path.Combine(strDossier, ExportOptions("Export.File")))
            wExport.WriteLine(ExportOptions("Export.Target"))
            EcrireRapport(wExport)
        End Using
    End Sub

    Private Sub VerifierProjet(ByVal file As String)
        If Not System.IO.File.Exists(file) Then
            Throw New FileNotFoundException("Project file not found: " & file, file)
        End If
    End Sub

    ' Each field of the member rows with its value, then each list, one line a row.
    Private Sub EcrireRapport(ByVal wRapport As TextWriter)
        For Each rMaitre As DataRow In dsBinding.Tables(strMember).Rows
            For Each cColonne As DataColumn In rMaitre.Table.Columns
                wRapport.WriteLine(rMaitre.Table.TableName & "." & cColonne.ColumnName & ": " & Convert.ToString(rMaitre(cColonne)))
            Next
            For Each relListe As DataRelation In rMaitre.Table.ChildRelations
                For Each rListe As DataRow In rMaitre.GetChildRows(relListe)
                    wRapport.WriteLine(relListe.ChildTable.TableName & ": " & String.Join("; ", rListe.ItemArray))
                Next
            Next
        Next
    End Sub
End Class

''' <summary>
''' The engine's core functions that AnalysePP calls.
''' </summary>
Public Class LlCore

    ''' <summary>
    ''' Writes the printer's name and duplex mode into the printer file beside the project file.
    ''' </summary>
    Public Sub LlSetPrinterInPrinterFile(ByVal projectType As LlProject, ByVal file As String, ByVal printerSettings As PrinterSettings)
        System.IO.File.WriteAllLines(FichierImprimante(file), {printerSettings.PrinterName, printerSettings.Duplex.ToString})
    End Sub

    Friend Function FichierImprimante(ByVal file As String) As String
        Return Path.ChangeExtension(file, ".lsp")
    End Function
End Class
