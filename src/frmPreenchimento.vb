Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Partial Public Class frmPreenchimento
    Inherits System.Windows.Forms.Form

    Friend WithEvents WBrowser As System.Windows.Forms.WebBrowser

    Dim bPostBack As Boolean
    Dim nContaAdicao As Integer

    Dim bConsultaAdicao As Boolean
    Dim bTemLI As Boolean

    Private Sub retornaAdicoes()

        ' bPostBack stays True for the whole sequence and is cleared only at the end.
        bPostBack = True
        DelayCampo(False)
        WBrowser.Document.GetElementById("idH2tab7").Children(0).InvokeMember("click")
        DelayCampo(False)
        If (bConsultaAdicao = True) Then
            DelayCampo(False)
            ' A tblAdicoes with just one child element means no additions are listed, so the page
            ' goes back to the declaration.
            If WBrowser.Document.GetElementById("tblAdicoes").Children.Count = 1 Then
                Try
                    WBrowser.Navigate(IIf(bModoEmix, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/importacaoweb-7/VoltarDI.do?pg=default#")
                Catch ex As Exception
                    ' If navigation throws, the return address is kept in strLinkAtual and
                    ' bClicaBotao is set instead.
                    bClicaBotao = True
                    strLinkAtual = (IIf(bModoEmix, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/importacaoweb-7/VoltarDI.do?pg=default#")
                End Try
            Else
                ' nContaAdicao picks the row; the click goes to the first element in that row's
                ' fourth cell.
                WBrowser.Document.GetElementById("tblAdicoes").Children(1).Children(nContaAdicao).Children(3).Children(0).InvokeMember("click")
            End If
        Else
            ' The addition counts as having a licence only when NR_LI for entry nContaAdicao is
            ' non-empty.
            bTemLI = (LerXML("NR_LI", "NODE_ADICOES", nContaAdicao, "", "", 0) <> "")  ' Pos Carga

            If bTemLI Then
                PreencheWebBrowser(WBrowser, "selectAdicao", "1", "value", "onchange", True)
                DelayCampo(False)
                PreencheWebBrowser(WBrowser, "numeroLi", LerXML("NR_LI", "NODE_ADICOES", nContaAdicao, "", "", 0), "value", "", True)
                DelayCampo(False)
                WBrowser.Document.GetElementById("btnIncluirAdicao").InvokeMember("click")

            Else
                If WBrowser.Document.GetElementById("tblAdicoes").Children.Count = 1 Then
                    Try
                        WBrowser.Navigate(IIf(bModoEmix, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/importacaoweb-7/VoltarDI.do?pg=default#")
                    Catch ex As Exception
                        bClicaBotao = True
                        strLinkAtual = (IIf(bModoEmix, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/importacaoweb-7/VoltarDI.do?pg=default#")
                    End Try
                Else
                    WBrowser.Document.GetElementById("btnIncAdicao").InvokeMember("click")
                End If
            End If
        End If
        DelayCampo(False)
        bPostBack = False
    End Sub

End Class
