<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        TxtPageSearch = New RichTextBox()
        LblStatus = New Label()
        LblSearch = New Label()
        TxtSearch = New TextBox()
        BtnSearch = New Button()
        LblTrackId = New Label()
        BtnGetLyr = New Button()
        BtnUpdLyr = New Button()
        TxtLyr = New RichTextBox()
        TxtSpf = New RichTextBox()
        BtnWriteLyr = New Button()
        TxtTracks = New TextBox()
        Label1 = New Label()
        SuspendLayout()
        ' 
        ' TxtPageSearch
        ' 
        TxtPageSearch.Location = New Point(24, 151)
        TxtPageSearch.Name = "TxtPageSearch"
        TxtPageSearch.ScrollBars = RichTextBoxScrollBars.ForcedVertical
        TxtPageSearch.Size = New Size(2286, 339)
        TxtPageSearch.TabIndex = 1
        TxtPageSearch.Text = ""
        ' 
        ' LblStatus
        ' 
        LblStatus.AutoSize = True
        LblStatus.Location = New Point(263, 580)
        LblStatus.Name = "LblStatus"
        LblStatus.Size = New Size(178, 32)
        LblStatus.TabIndex = 2
        LblStatus.Text = "Status: None"
        ' 
        ' LblSearch
        ' 
        LblSearch.AutoSize = True
        LblSearch.Location = New Point(234, 28)
        LblSearch.Name = "LblSearch"
        LblSearch.Size = New Size(161, 32)
        LblSearch.TabIndex = 5
        LblSearch.Text = "Title/Author"
        ' 
        ' TxtSearch
        ' 
        TxtSearch.Location = New Point(419, 22)
        TxtSearch.Name = "TxtSearch"
        TxtSearch.Size = New Size(1891, 38)
        TxtSearch.TabIndex = 6
        TxtSearch.Text = "la notte arisa"
        ' 
        ' BtnSearch
        ' 
        BtnSearch.Location = New Point(12, 9)
        BtnSearch.Name = "BtnSearch"
        BtnSearch.Size = New Size(178, 62)
        BtnSearch.TabIndex = 7
        BtnSearch.Text = "Search"
        BtnSearch.UseVisualStyleBackColor = True
        ' 
        ' LblTrackId
        ' 
        LblTrackId.AutoSize = True
        LblTrackId.Font = New Font("Microsoft Sans Serif", 9.900001F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        LblTrackId.Location = New Point(204, 97)
        LblTrackId.Name = "LblTrackId"
        LblTrackId.Size = New Size(202, 39)
        LblTrackId.TabIndex = 10
        LblTrackId.Text = "Track: None"
        ' 
        ' BtnGetLyr
        ' 
        BtnGetLyr.Location = New Point(12, 83)
        BtnGetLyr.Name = "BtnGetLyr"
        BtnGetLyr.Size = New Size(178, 62)
        BtnGetLyr.TabIndex = 11
        BtnGetLyr.Text = "Get Lyrics"
        BtnGetLyr.UseVisualStyleBackColor = True
        ' 
        ' BtnUpdLyr
        ' 
        BtnUpdLyr.Location = New Point(35, 580)
        BtnUpdLyr.Name = "BtnUpdLyr"
        BtnUpdLyr.Size = New Size(194, 79)
        BtnUpdLyr.TabIndex = 12
        BtnUpdLyr.Text = "Update Lyricss"
        BtnUpdLyr.UseVisualStyleBackColor = True
        ' 
        ' TxtLyr
        ' 
        TxtLyr.Location = New Point(24, 675)
        TxtLyr.Name = "TxtLyr"
        TxtLyr.Size = New Size(1103, 435)
        TxtLyr.TabIndex = 13
        TxtLyr.Text = ""
        ' 
        ' TxtSpf
        ' 
        TxtSpf.Location = New Point(1153, 675)
        TxtSpf.Name = "TxtSpf"
        TxtSpf.Size = New Size(1157, 435)
        TxtSpf.TabIndex = 14
        TxtSpf.Text = ""
        ' 
        ' BtnWriteLyr
        ' 
        BtnWriteLyr.Location = New Point(2116, 580)
        BtnWriteLyr.Name = "BtnWriteLyr"
        BtnWriteLyr.Size = New Size(194, 79)
        BtnWriteLyr.TabIndex = 15
        BtnWriteLyr.Text = "Write Lyricss"
        BtnWriteLyr.UseVisualStyleBackColor = True
        ' 
        ' TxtTracks
        ' 
        TxtTracks.Location = New Point(804, 496)
        TxtTracks.Multiline = True
        TxtTracks.Name = "TxtTracks"
        TxtTracks.ScrollBars = ScrollBars.Vertical
        TxtTracks.Size = New Size(1262, 173)
        TxtTracks.TabIndex = 16
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(575, 499)
        Label1.Name = "Label1"
        Label1.Size = New Size(193, 32)
        Label1.TabIndex = 17
        Label1.Text = "Spotify Tracks"
        ' 
        ' Form1
        ' 
        AutoScaleDimensions = New SizeF(16F, 31F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(2328, 1129)
        Controls.Add(Label1)
        Controls.Add(TxtTracks)
        Controls.Add(BtnWriteLyr)
        Controls.Add(TxtSpf)
        Controls.Add(TxtLyr)
        Controls.Add(BtnUpdLyr)
        Controls.Add(BtnGetLyr)
        Controls.Add(LblTrackId)
        Controls.Add(BtnSearch)
        Controls.Add(TxtSearch)
        Controls.Add(LblSearch)
        Controls.Add(LblStatus)
        Controls.Add(TxtPageSearch)
        MinimumSize = New Size(2360, 1200)
        Name = "Form1"
        StartPosition = FormStartPosition.CenterScreen
        Text = "Form1"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents TxtPageSearch As RichTextBox
    Friend WithEvents LblStatus As Label
    Friend WithEvents LblSearch As Label
    Friend WithEvents TxtSearch As TextBox
    Friend WithEvents BtnSearch As Button
    Friend WithEvents LblTrackId As Label
    Friend WithEvents BtnGetLyr As Button
    Friend WithEvents BtnUpdLyr As Button
    Friend WithEvents TxtLyr As RichTextBox
    Friend WithEvents TxtSpf As RichTextBox
    Friend WithEvents BtnWriteLyr As Button
    Friend WithEvents TxtTracks As TextBox
    Friend WithEvents Label1 As Label
End Class
