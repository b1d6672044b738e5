''' <summary>
''' Drives frmExample through its own controls and checks that each valid client code typed and sent
''' comes back as exactly one "Login" line in the received list.
''' </summary>
Public Class ExampleTests

    <Fact>
    Public Sub ClientCodesTypedAndSentComeBackInTheList()
        Using frm As New frmExample
            frm.Show()
            Dim xtbClientCode As ValidatedTextBox = frm.Controls.Find("xtbClientCode", True)(0)
            Dim btnSend As Button = frm.Controls.Find("btnSend", True)(0)
            Dim lstRecd As ListBox = frm.Controls.Find("lstRecd", True)(0)
            ' This click comes before any code is typed and must add nothing to the list.
            btnSend.PerformClick()
            For Each sCode As String In {"ONE", "TWO"}
                xtbClientCode.Text = sCode
                btnSend.PerformClick()
            Next
            Assert.True(WaitFor(Function() lstRecd.Items.Count >= 2))
            ' The pause and DoEvents let any extra item arrive and run the pending BeginInvoke
            ' calls before the exact list is checked.
            Threading.Thread.Sleep(300)
            Application.DoEvents()
            Assert.Equal({"Login ONE", "Login TWO"}, lstRecd.Items.Cast(Of String)())
            frm.Close()
        End Using
    End Sub

End Class
