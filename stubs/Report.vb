' Stand-in for the report previewer (DataPLAN_SDK.Rules.Report) and its data sources
' (xPlanToolkit.Windows.Forms.Report). The renderer is not rebuilt: Preview opens a child
' form that lists, for each data set of the report, the rows of its data source in the
' columns of that data set's fields.
Namespace Global.xPlanToolkit.Windows.Forms.Report

    Public Class DataSourceObject
        Public Property Name As String
        Public Property Value As Object
    End Class

End Namespace

Namespace Global.DataPLAN_SDK.Rules

    Public Module Report
        Public Sub Preview(ByVal EntityNameParent As String, ByVal EntityName As String, ByVal ReportName As String,
                           ByVal DataSources As List(Of DataSourceObject), ByVal Description As String, ByVal MdiParent As Form)
            Dim Rdl = XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ReportName))
            Dim Child As New Form With {.Text = Description, .MdiParent = MdiParent, .WindowState = FormWindowState.Maximized}
            For Each DataSet In Rdl.Descendants.Where(Function(E) E.Name.LocalName = "DataSet")
                Dim Name As String = DataSet.@Name
                Dim Source = DataSources.FirstOrDefault(Function(D) D.Name = Name)
                If Source Is Nothing Then Throw New ArgumentException("Manca la sorgente dati " & Name & " per " & ReportName & ".")
                Dim Fields = DataSet.Descendants.Where(Function(E) E.Name.LocalName = "DataField").Select(Function(E) E.Value).ToList
                Dim List As New ListView With {.Name = Name, .View = View.Details, .Dock = DockStyle.Fill}
                For Each Field In Fields
                    List.Columns.Add(Field)
                Next
                For Each Row As DataRow In CType(Source.Value, DataTable).Rows
                    List.Items.Add(New ListViewItem(Fields.Select(Function(F) Row(F).ToString).ToArray))
                Next
                Child.Controls.Add(List)
            Next
            Child.Show()
        End Sub
    End Module

End Namespace
