Public Class TextureForm
    ''' <summary>
    ''' Must be assigned before the form loads, because the Load initializer and both handlers read
    ''' and write the texture settings through it.
    ''' </summary>
    Public sys As DX11.System.System

    ''' <summary>
    ''' The boxes show the settings the other way round: ticked means shown. Setting Checked raises
    ''' CheckedChanged, which writes the same value back.
    ''' </summary>
    Private Sub TextureForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        chkShowFloor.Checked = Not sys.Graphics.DoNotShowFloor
        chkShowTexture.Checked = Not sys.Graphics.DoNotShowTexture
    End Sub

    Private Sub chkShowFloor_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowFloor.CheckedChanged
        sys.Graphics.DoNotShowFloor = Not chkShowFloor.Checked
    End Sub

    Private Sub chkShowTexture_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowTexture.CheckedChanged
        sys.Graphics.DoNotShowTexture = Not chkShowTexture.Checked
    End Sub
End Class
