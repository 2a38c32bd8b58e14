Imports System.Web.HttpContext
Imports System.Xml.Linq
''' <summary>
''' Decides whether a form control is read-only. A result of True means read-only.
''' </summary>
Public Class SchedeFunc

    ''' <summary>
    ''' The result comes from the user flag first, then the module edit right taken from Ctrl1, then
    ''' the Value_ReadOnly mode. Any exception, such as no user row, an empty Ctrl1 or a value that
    ''' can't be converted, ends in the Catch and yields read-only.
    ''' </summary>
    Public Function CTRLReadOnly(Modulo As String, XMLControl As XElement, ByVal DatiUtenti As DataTable, Value_ReadOnly As Integer, Ctrl1 As DataRow(), Ctrl2 As DataRow()) As Boolean
        Try
            ' A read-only user overrides every other rule.
            If DatiUtenti.Rows(0).Item("USER_READONLY") = 1 Then
                Return True
            End If
            Dim modificaGruppo As Boolean
            ' Ctrl1(0) is read before the Length checks further down, so an empty Ctrl1 throws
            ' here and the method returns True.
            Dim RecGruppiE02 As String = Ctrl1(0).Item("editablegruppimodulo")

            ' Entries are separated by "|" and each holds "module,flag". The first entry whose
            ' module equals Modulo supplies the flag, converted to Boolean. For example,
            ' "ANAG,1|ORD,0" with Modulo "ORD" gives False. If no entry matches, modificaGruppo
            ' stays False.
            Dim stringGruppi As String() = RecGruppiE02.Split("|")
            For Each subString As String In stringGruppi
                'Se il gruppo dell'utente ha accesso in modifica al modulo del filtro e alla attribute nell'xml visible="true"
                If Modulo = subString.Split(",")(0) Then
                    modificaGruppo = subString.Split(",")(1)
                    Exit For
                End If
            Next
            ' In mode 1 the control is editable only when the group can edit, neither row sets
            ' READONLYGSA, and the XML enabled attribute is present and true.
            Select Case Value_ReadOnly
                Case 1
                    If modificaGruppo Then
                        If Ctrl1.Length > 0 Then
                            If Ctrl1(0)("READONLYGSA") = 1 Then
                                Return True
                            End If
                        End If
                        If Ctrl2.Length > 0 Then
                            If Ctrl2(0)("READONLYGSA") = 1 Then
                                Return True
                            End If
                        End If

                        ' An enabled value that CBool can't parse throws, which also leads to
                        ' read-only.
                        If Not String.IsNullOrEmpty(XMLControl.@enabled) Then
                            Return Not CBool(XMLControl.@enabled)
                        Else
                            'Non puoi leggere? e non puoi scrivere
                            Return True
                        End If
                    Else
                        'Non puoi leggere? e non puoi scrivere
                        Return True
                    End If
                ' In mode 0 the control is editable by default. When Ctrl1 sets READONLYGSA,
                ' valDefault and TIPOLOGIA decide instead of enabled, and Ctrl2 is not consulted.
                Case 0
                    If modificaGruppo Then
                        If Ctrl1.Length > 0 Then
                            If Ctrl1(0)("READONLYGSA") = 1 Then
                                'Imposta attributo readonly legato al default del campo in tabella o alla tipologia
                                'attributo per la select
                                If (Not String.IsNullOrEmpty(XMLControl.@valDefault)) AndAlso XMLControl.@valDefault.Length > 0 Then
                                    'attributo per modificare il valore di default
                                    If Ctrl1(0)("VALDEFAULTMODIF") = 0 Then
                                        Return True
                                    Else
                                        Return False
                                    End If
                                ElseIf Ctrl1(0)("TIPOLOGIA") = 4 Then
                                    'attributo per select multipla
                                    Return True
                                Else
                                    Return False
                                End If
                            End If
                        End If
                        ' A missing enabled attribute means editable here, the opposite of mode 1.
                        If Not String.IsNullOrEmpty(XMLControl.@enabled) Then
                            Return Not CBool(XMLControl.@enabled)
                        Else
                            Return False
                        End If
                    Else
                        'Non puoi scrivere quindi sicuramente sarà ReadOnly
                        Return True
                    End If
                ' Any other mode looks only at the group edit right.
                Case Else
                    If modificaGruppo Then
                        Return False
                    Else
                        Return True
                    End If
            End Select

        Catch ex As Exception
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Same decision as CTRLReadOnly, but it uses a Boolean in place of the XML enabled attribute.
    ''' </summary>
    Public Function CTRLReadOnlyNoXml(Modulo As String, Enabled As Boolean, ByVal DatiUtenti As DataTable, Value_ReadOnly As Integer, Ctrl1 As DataRow(), Ctrl2 As DataRow()) As Boolean
        Try
            If DatiUtenti.Rows(0).Item("USER_READONLY") = 1 Then
                Return True
            End If
            Dim modificaGruppo As Boolean
            Dim RecGruppiE02 As String = Ctrl1(0).Item("editablegruppimodulo")
            Dim conta As Integer
            ' There is no Exit For, so the last matching entry wins. For example, "ORD,1|ORD,0"
            ' gives False.
            For conta = 0 To RecGruppiE02.Split("|").Count - 1
                'Se il gruppo dell'utente ha accesso in modifica al modulo del filtro e alla attribute nell'xml visible="true"
                If Modulo = RecGruppiE02.Split("|")(conta).Split(",")(0) Then
                    modificaGruppo = RecGruppiE02.Split("|")(conta).Split(",")(1)
                End If
            Next
            Select Case Value_ReadOnly
                Case 1
                    If modificaGruppo Then
                        If Ctrl1.Length > 0 Then
                            If Ctrl1(0)("READONLYGSA") = 1 Then
                                Return True
                            End If
                        End If
                        If Ctrl2.Length > 0 Then
                            If Ctrl2(0)("READONLYGSA") = 1 Then
                                Return True
                            End If
                        End If

                        ' Both branches return Not Enabled.
                        If Enabled Then
                            Return Not Enabled
                        Else
                            'Non puoi leggere? e non puoi scrivere
                            Return True
                        End If
                    Else
                        'Non puoi leggere? e non puoi scrivere
                        Return True
                    End If
                Case 0
                    If modificaGruppo Then
                        If Ctrl1.Length > 0 Then
                            ' Unlike CTRLReadOnly, READONLYGSA in mode 0 returns editable
                            ' directly.
                            If Ctrl1(0)("READONLYGSA") = 1 Then
                                Return False
                            End If
                        End If
                        ' Both branches return False, so in mode 0 a group that can edit always
                        ' gets an editable control.
                        If Enabled Then
                            Return Not Enabled
                        Else
                            Return False
                        End If
                    Else
                        'Non puoi scrivere quindi sicuramente sarà ReadOnly
                        Return True
                    End If
                Case Else
                    If modificaGruppo Then
                        Return False
                    Else
                        Return True
                    End If
            End Select

        Catch ex As Exception
            Return True
        End Try
    End Function
End Class
