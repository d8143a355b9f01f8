' Dialog that edits a World's width, height and background image file. Setting World copies its
' values into the controls. Reading World builds a new World from the controls only after OK was
' clicked, and otherwise it gives Nothing. Choosing a file through the browse dialog or typing a
' name reloads the preview image.
Partial Public Class WorldEditor
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private pAccepted As Boolean

    Public ReadOnly Property Accepted() As Boolean
        Get
            Return pAccepted
        End Get
    End Property

    Public Property World() As World
        Get
            ' Closing by any way other than OK leaves pAccepted False, so callers get Nothing and
            ' can treat it as a cancel.
            If Not pAccepted Then Return Nothing
            Dim result As New World
            With result
                .Width = worldWidth.Value
                .Height = worldHeight.Value
                .Background = fileName.Text
            End With
            Return result
        End Get
        Set(ByVal Value As World)
            ' A Nothing value leaves the controls as they are.
            If Not Value Is Nothing Then
                With Value
                    worldWidth.Value = .Width
                    worldHeight.Value = .Height
                    fileName.Text = .Background
                End With
            End If
        End Set
    End Property

    Private Sub ButtonOKClick(ByVal sender As Object, ByVal e As System.EventArgs)
        pAccepted = True
        Close()
    End Sub

    Private Sub ButtonBrowseClick(ByVal sender As Object, ByVal e As System.EventArgs)
        backgroundChooser.ShowDialog()
    End Sub

    Private Sub BackgroundChooserFileOk(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        fileName.Text = backgroundChooser.FileName
    End Sub

    Private Sub FileNameTextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim OldPreview As Image = worldPreview.Image
            ' The name is resolved against the install directory. If loading throws, the error is
            ' swallowed and the previous preview stays, undisposed.
            worldPreview.Image = Image.FromFile(Utils.AddFullPath(fileName.Text, MainForm.InstallDir))
            ' The replaced preview lets go of its file.
            If Not OldPreview Is Nothing Then OldPreview.Dispose()
        Catch
        End Try
    End Sub
End Class
