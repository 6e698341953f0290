' Records which keyboard keys are pressed, one Boolean per Keys value. Initialize seeds the table,
' KeyDown and KeyUp set entries, and IsKeyDown reads them.
Imports System.Windows.Forms

Namespace DX11.Inputs
    Public Class Input
        Implements ICloneable

#Region " Fields "

        Private InputKeys As New Dictionary(Of Keys, Boolean)

#End Region 'Fields

#Region " Methods "

#Region " Public "

        Friend Sub Initialize()
            For Each key As Object In [Enum].GetValues(GetType(Keys))
                ' Assigning through the indexer instead of Add lets values that repeat in the enum
                ' overwrite rather than throw.
                InputKeys(CType(key, Keys)) = False
            Next

        End Sub

#End Region 'Public

#Region " Friend "

        Friend Function IsKeyDown(ByVal key As Keys) As Boolean
            ' Throws for a key missing from the table, so Initialize must run first.
            Return InputKeys(key)
        End Function
        Friend Sub KeyDown(ByVal key As Keys)
            InputKeys(key) = True
        End Sub
        Friend Sub KeyUp(ByVal key As Keys)
            InputKeys(key) = False
        End Sub

#End Region 'Friend

#Region " Interfaces "

        ''' <summary>
        ''' A snapshot of the key states, with its own table.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Dim copy As Input = CType(MyBase.MemberwiseClone, Input)
            ' MemberwiseClone shares the dictionary, so a new one keeps the copy unchanged by
            ' later key events.
            copy.InputKeys = New Dictionary(Of Keys, Boolean)(InputKeys)
            Return copy
        End Function

#End Region 'Interfaces

#End Region 'Methods

    End Class

End Namespace
