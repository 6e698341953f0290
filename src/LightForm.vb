Public Class LightForm
    ''' <summary>
    ''' Every handler and initializer reads and writes the lighting through this field, so it must
    ''' be assigned before the form is shown and Load runs; otherwise the first access throws a
    ''' NullReferenceException.
    ''' </summary>
    Public sys As DX11.System.System

    'Ambient Color

    Private Sub InitializeAmbientColor()
        Dim r, g, b, a As Single

        ' The vector is read as X, Y, Z, W and treated as red, green, blue and alpha; each
        ' component is multiplied by 100 to get a slider position, so 0.35 becomes 35.
        r = sys.Graphics.Light.AmbientColor.X
        g = sys.Graphics.Light.AmbientColor.Y
        b = sys.Graphics.Light.AmbientColor.Z
        a = sys.Graphics.Light.AmbientColor.W

        ' Alpha goes to TrackBar1 and red, green and blue to TrackBars 2 to 4. A scaled value
        ' outside a slider's Minimum to Maximum range makes the Value setter throw. Setting Value
        ' from code does not raise Scroll, so loading does not write the colour back.
        TrackBar1.Value = CInt(a * 100)
        TrackBar2.Value = CInt(r * 100)
        TrackBar3.Value = CInt(g * 100)
        TrackBar4.Value = CInt(b * 100)
    End Sub

    Private Sub TrackBar1_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackBar1.Scroll
        Dim level As Single
        ' The slider position is divided by 100 to give back the 0-to-1 style component, so
        ' position 37 becomes 0.37. The / operator divides as floating point, not as integers.
        level = TrackBar1.Value / 100

        SetAmbientLight(level, 1)
    End Sub

    Private Sub TrackBar2_Scrol(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackBar2.Scroll
        Dim level As Single

        level = TrackBar2.Value / 100

        SetAmbientLight(level, 2)
    End Sub

    Private Sub TrackBar3_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackBar3.Scroll
        Dim level As Single

        level = TrackBar3.Value / 100

        SetAmbientLight(level, 3)
    End Sub

    Private Sub TrackBar4_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackBar4.Scroll
        Dim level As Single

        level = TrackBar4.Value / 100

        SetAmbientLight(level, 4)
    End Sub

    ''' <summary>
    ''' Reads all four current components, replaces only the one picked by index (1 alpha, 2 red, 3
    ''' green, 4 blue) and writes all four back, so the other channels keep their values. An index
    ''' outside 1 to 4 writes the colour back unchanged. The result is always True and every caller
    ''' ignores it.
    ''' </summary>
    Private Function SetAmbientLight(ByVal Value As Single, ByVal index As Integer) As Boolean
        Dim r, g, b, a As Single

        'open the value;
        r = sys.Graphics.Light.AmbientColor.X
        g = sys.Graphics.Light.AmbientColor.Y
        b = sys.Graphics.Light.AmbientColor.Z
        a = sys.Graphics.Light.AmbientColor.W

        ' Example: with the current colour at r 0.2, g 0.3, b 0.4, a 1.0, index 3 and Value 0.8
        ' give the call SetAmbientColor(0.2, 0.8, 0.4, 1.0).
        Select Case index
            Case 1
                a = Value
            Case 2
                r = Value
            Case 3
                g = Value
            Case 4
                b = Value
        End Select

        Call sys.Graphics.Light.SetAmbientColor(r, g, b, a)

        Return True
    End Function

    'Light Direction
    Private Sub InitializeLightDirection()
        Dim x, y, z As Single

        x = sys.Graphics.Light.Direction.X
        y = sys.Graphics.Light.Direction.Y
        z = sys.Graphics.Light.Direction.Z

        ' The slider numbering runs backwards here, with X on TrackBar7, Y on TrackBar6 and Z on
        ' TrackBar5. Negative direction components need sliders whose Minimum is below zero.
        TrackBar7.Value = CInt(x * 100)
        TrackBar6.Value = CInt(y * 100)
        TrackBar5.Value = CInt(z * 100)
    End Sub

    Private Sub TrackBar7_Scrol(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackBar7.Scroll
        Dim level As Single

        level = TrackBar7.Value / 100

        SetLightDirection(level, 1)
    End Sub

    Private Sub TrackBar6_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackBar6.Scroll
        Dim level As Single

        level = TrackBar6.Value / 100

        SetLightDirection(level, 2)
    End Sub

    Private Sub TrackBar5_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackBar5.Scroll
        Dim level As Single

        level = TrackBar5.Value / 100

        SetLightDirection(level, 3)
    End Sub

    ''' <summary>
    ''' Uses the same read, replace one, write back pattern for the three direction components (1 X,
    ''' 2 Y, 3 Z). The vector is passed to SetDirection without being normalised here.
    ''' </summary>
    Private Function SetLightDirection(ByVal Value As Single, ByVal index As Integer) As Boolean
        Dim x, y, z As Single

        'open the value;
        x = sys.Graphics.Light.Direction.X
        y = sys.Graphics.Light.Direction.Y
        z = sys.Graphics.Light.Direction.Z

        Select Case index
            Case 1
                x = Value
            Case 2
                y = Value
            Case 3
                z = Value
        End Select

        Call sys.Graphics.Light.SetDirection(x, y, z)

        Return True
    End Function

    'Diffuse Color
    Private Sub InitializeDiffuseColor()
        Dim x, y, z, w As Single

        x = sys.Graphics.Light.DiffuseColor.X
        y = sys.Graphics.Light.DiffuseColor.Y
        z = sys.Graphics.Light.DiffuseColor.Z
        w = sys.Graphics.Light.DiffuseColor.W

        ' W goes to TrackBar11, and X, Y and Z go to TrackBars 10, 9 and 8.
        TrackBar11.Value = CInt(w * 100)
        TrackBar10.Value = CInt(x * 100)
        TrackBar9.Value = CInt(y * 100)
        TrackBar8.Value = CInt(z * 100)
    End Sub

    Private Sub TrackBar11_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackBar11.Scroll
        Dim level As Single

        level = TrackBar11.Value / 100

        SetDiffuseLight(level, 1)
    End Sub

    Private Sub TrackBar10_Scrol(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackBar10.Scroll
        Dim level As Single

        level = TrackBar10.Value / 100

        SetDiffuseLight(level, 2)
    End Sub

    Private Sub TrackBar9_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackBar9.Scroll
        Dim level As Single

        level = TrackBar9.Value / 100

        SetDiffuseLight(level, 3)
    End Sub

    Private Sub TrackBar8_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackBar8.Scroll
        Dim level As Single

        level = TrackBar8.Value / 100

        SetDiffuseLight(level, 4)
    End Sub

    ''' <summary>
    ''' Index 1 replaces W and indexes 2 to 4 replace X, Y and Z. All four components are then
    ''' passed to SetDiffuseColor.
    ''' </summary>
    Private Function SetDiffuseLight(ByVal Value As Single, ByVal index As Integer) As Boolean
        Dim x, y, z, w As Single

        x = sys.Graphics.Light.DiffuseColor.X
        y = sys.Graphics.Light.DiffuseColor.Y
        z = sys.Graphics.Light.DiffuseColor.Z
        w = sys.Graphics.Light.DiffuseColor.W

        Select Case index
            Case 1
                w = Value
            Case 2
                x = Value
            Case 3
                y = Value
            Case 4
                z = Value
        End Select

        Call sys.Graphics.Light.SetDiffuseColor(x, y, z, w)

        Return True
    End Function

    'Spacular Color
    Private Sub InitializeSpacularColor()
        Dim x, y, z, w As Single

        x = sys.Graphics.Light.SpecularColor.X
        y = sys.Graphics.Light.SpecularColor.Y
        z = sys.Graphics.Light.SpecularColor.Z
        w = sys.Graphics.Light.SpecularColor.W

        ' W goes to TrackBar15, and X, Y and Z go to TrackBars 14, 13 and 12.
        TrackBar15.Value = CInt(w * 100)
        TrackBar14.Value = CInt(x * 100)
        TrackBar13.Value = CInt(y * 100)
        TrackBar12.Value = CInt(z * 100)
        ' If this text differs from the current text, assigning it raises TextChanged. That
        ' handler then sends the same power to both the directional light and the spot light.
        txtSpecularPower.Text = sys.Graphics.Light.SpecularPower
    End Sub

    Private Sub TrackBar15_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackBar15.Scroll
        Dim level As Single

        level = TrackBar15.Value / 100

        Call SetSpecularLight(level, 1)
    End Sub

    Private Sub TrackBar14_Scrol(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackBar14.Scroll
        Dim level As Single

        level = TrackBar14.Value / 100

        Call SetSpecularLight(level, 2)
    End Sub

    Private Sub TrackBar13_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackBar13.Scroll
        Dim level As Single

        level = TrackBar13.Value / 100

        Call SetSpecularLight(level, 3)
    End Sub

    Private Sub TrackBar12_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackBar12.Scroll
        Dim level As Single

        level = TrackBar12.Value / 100

        Call SetSpecularLight(level, 4)
    End Sub

    ''' <summary>
    ''' Index 1 replaces W and indexes 2 to 4 replace X, Y and Z, as in SetDiffuseLight.
    ''' </summary>
    Private Function SetSpecularLight(ByVal Value As Single, ByVal index As Integer) As Boolean
        Dim x, y, z, w As Single

        x = sys.Graphics.Light.SpecularColor.X
        y = sys.Graphics.Light.SpecularColor.Y
        z = sys.Graphics.Light.SpecularColor.Z
        w = sys.Graphics.Light.SpecularColor.W

        Select Case index
            Case 1
                w = Value
            Case 2
                x = Value
            Case 3
                y = Value
            Case 4
                z = Value
        End Select

        Call sys.Graphics.Light.SetSpecularColor(x, y, z, w)

        Return True
    End Function

    Private Sub txtSpecularPower_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSpecularPower.TextChanged
        Dim power As Single

        ' An empty box counts as power 0, so clearing the text sets the power to zero instead of
        ' restoring the old value.
        If txtSpecularPower.Text = "" Then
            power = 0
        Else
            ' Text that cannot be parsed becomes -1, so it takes the same restore branch as a
            ' typed negative number such as "-3". Parsing follows the current culture's number
            ' format.
            If Not Single.TryParse(txtSpecularPower.Text, power) Then power = -1
        End If

        If (power >= 0) Then
            Call sys.Graphics.Light.SetSpecularPower(power)

            ' The spot light gets the same power, which keeps the two lights' specular power
            ' equal.
            Call sys.Graphics.SpotLight.SetSpecularPower(power)
        Else
            ' Puts the light's stored power back in place of the rejected text. Setting Text
            ' raises TextChanged again, and the stored value is then parsed and applied.
            txtSpecularPower.Text = sys.Graphics.Light.SpecularPower
        End If
    End Sub

    Private Sub LightForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Each initializer copies one group of light settings from sys into its sliders.
        Call InitializeAmbientColor()
        Call InitializeLightDirection()
        Call InitializeDiffuseColor()
        Call InitializeSpacularColor()
    End Sub
End Class
