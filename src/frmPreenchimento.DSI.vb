' Takes the process ID from LerXML, passes it through TrataProcesso, and writes it into the
' browser's idDI field. It then sends a keystroke and passes "onblur" for tipoNaturezaOperacao,
' calling DelayCampo between steps.
Partial Public Class frmPreenchimento
    Inherits System.Windows.Forms.Form

    Private Sub PreencheDSI()
        Dim sIDProcesso As String
        sIDProcesso = LerXML("ID_PROCESSO", "", 0, "", "", 0)
        sIDProcesso = TrataProcesso(sIDProcesso)
        DelayCampo(False)
        PreencheWebBrowser(WBrowser, "idDI", sIDProcesso, "value", "", True)
        DelayCampo(False)
        SendKeys.SendWait("^")
        DelayCampo(False)
        PreencheWebBrowser(WBrowser, "tipoNaturezaOperacao", "", "value", "onblur", True)
        DelayCampo(False)
    End Sub

End Class
