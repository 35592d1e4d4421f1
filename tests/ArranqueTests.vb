Public Class ArranqueTests

    <Fact>
    Public Sub Msg_EscribeLaLineaEnElListBox()
        Using loForma As New TORLATOR.Form1
            loForma.Msg("Prueba", False, "sin servidor")
            Dim loLista = CType(loForma.Controls("ListBox1"), ListBox)
            Assert.EndsWith("Prueba: ERROR: sin servidor", loLista.Items(0).ToString)
        End Using
    End Sub

End Class
