' Holds two value types used for tickets. ConfAlert turns alert day counts into four nullable
' slots, two for the start and two for the end, from strings, from nullable integers or from one
' text matched by RegexFormat. Text inputs keep only numbers greater than zero, and an exception
' during filling falls back to an empty configuration. TicketSave is a plain data carrier that
' implements ITicket through auto-properties and adds a list of extra parameters outside the
' interface.
Imports System.Text.RegularExpressions
Imports System.Web.UI.WebControls
Imports PWKernel.Documentale.Invio
Imports PWKernel.DocumentManagerV2
Imports PWKernel.Network.PWC
Imports PWKernel.Network.PWC.Abstract

Partial Public Class FunzioniTicket

#Region "GestioneAlert"

    ''' <summary>
    ''' Struttura dati per gestione configurazione settimaniale AlertPianificato.
    ''' </summary>
    Partial Structure ConfAlert

        ''' <summary>
        ''' Start slots are filled only when DataInizioValida is true, and end slots only when
        ''' DataFineValida is true; a slot whose flag is false keeps its default. A text becomes a
        ''' value only if it parses as an integer greater than zero: "3" gives 3, while "0", "-2",
        ''' "abc", an empty string or Nothing give an empty Nullable.
        ''' </summary>
        Sub New(DataInizioValida As Boolean, GGIni1 As String, GGIni2 As String,
                DataFineValida As Boolean, GGFin1 As String, GGFin2 As String)
            Try
                Dim aIntermedio As New Nullable(Of Integer)(0)
                If DataInizioValida Then
                    ' If(GGIni1, "") maps Nothing to an empty string, so TryParse fails and the
                    ' slot ends up empty.
                    GGAlert1Inizio = If(Integer.TryParse(If(GGIni1, ""), aIntermedio) AndAlso aIntermedio > 0, aIntermedio, New Nullable(Of Integer))
                    GGAlert2Inizio = If(Integer.TryParse(If(GGIni2, ""), aIntermedio) AndAlso aIntermedio > 0, aIntermedio, New Nullable(Of Integer))
                End If
                If DataFineValida Then
                    GGAlert1Fine = If(Integer.TryParse(If(GGFin1, ""), aIntermedio) AndAlso aIntermedio > 0, aIntermedio, New Nullable(Of Integer))
                    GGAlert2Fine = If(Integer.TryParse(If(GGFin2, ""), aIntermedio) AndAlso aIntermedio > 0, aIntermedio, New Nullable(Of Integer))
                End If
            Catch ex As Exception
                ' Any exception clears all four slots, so a partly filled configuration is not
                ' kept.
                GGAlert1Inizio = New Nullable(Of Integer)
                GGAlert2Inizio = New Nullable(Of Integer)
                GGAlert1Fine = New Nullable(Of Integer)
                GGAlert2Fine = New Nullable(Of Integer)

            End Try
        End Sub

        ''' <summary>
        ''' Unlike the string overload, values are copied as given, with no check that they are
        ''' positive, so 0 or a negative number is stored unchanged. The validity flags still decide
        ''' which pair is copied.
        ''' </summary>
        Sub New(DataInizioValida As Boolean, GGIni1 As Nullable(Of Integer), GGIni2 As Nullable(Of Integer),
                DataFineValida As Boolean, GGFin1 As Nullable(Of Integer), GGFin2 As Nullable(Of Integer))
            Try
                Dim aIntermedio As New Nullable(Of Integer)(0)
                If DataInizioValida Then
                    GGAlert1Inizio = GGIni1
                    GGAlert2Inizio = GGIni2
                End If
                If DataFineValida Then
                    GGAlert1Fine = GGFin1
                    GGAlert2Fine = GGFin2
                End If
            Catch ex As Exception
                GGAlert1Inizio = New Nullable(Of Integer)
                GGAlert2Inizio = New Nullable(Of Integer)
                GGAlert1Fine = New Nullable(Of Integer)
                GGAlert2Fine = New Nullable(Of Integer)

            End Try
        End Sub

        ''' <summary>
        ''' Parsing della stringa per l'assegnazione della configurazione ConfAlert.
        ''' </summary>
        ''' <param name="Value">Stringa da convertire</param>
        Shared Function Parse(Value As String) As Object
            Try
                ' An exception thrown while building from the text is swallowed and replaced by
                ' the default ConfAlert. The result is typed as Object, so callers must cast it
                ' back.
                Return New ConfAlert(Value)
            Catch ex As Exception
                Return New ConfAlert
            End Try
        End Function

        ''' <summary>
        ''' Fills c from value through RegexFormat. The match must succeed with exactly five groups:
        ''' the whole match plus four captures, read in order as first start, second start, first
        ''' end and second end. On a failed or differently shaped match, c is left untouched rather
        ''' than cleared.
        ''' </summary>
        Private Sub Parse(value As String, ByRef c As ConfAlert)
            Try
                Dim aIntermedio As New Nullable(Of Integer)(0)
                Dim m = RegexFormat.Match(value)
                If Not m.Success OrElse m.Groups.Count <> 5 Then Exit Sub
                ' Each capture follows the same positive-integer rule as the string constructor,
                ' so captures "5", "", "10" and "0" give 5, empty, 10 and empty.
                c.GGAlert1Inizio = If(Integer.TryParse(If(m.Groups(1).Value, ""), aIntermedio) AndAlso aIntermedio > 0, aIntermedio, New Nullable(Of Integer))
                c.GGAlert2Inizio = If(Integer.TryParse(If(m.Groups(2).Value, ""), aIntermedio) AndAlso aIntermedio > 0, aIntermedio, New Nullable(Of Integer))
                c.GGAlert1Fine = If(Integer.TryParse(If(m.Groups(3).Value, ""), aIntermedio) AndAlso aIntermedio > 0, aIntermedio, New Nullable(Of Integer))
                c.GGAlert2Fine = If(Integer.TryParse(If(m.Groups(4).Value, ""), aIntermedio) AndAlso aIntermedio > 0, aIntermedio, New Nullable(Of Integer))

            Catch ex As Exception
                ' An exception resets c to the default structure, discarding any slots already
                ' assigned above.
                c = New ConfAlert
            End Try
        End Sub

    End Structure

#End Region


    Partial Public Structure TicketSave
        Implements ITicket

        ''' <summary>
        ''' All members are auto-properties, each mapped to the ITicket member of the same name.
        ''' Because TicketSave is a structure, assigning it copies every value.
        ''' </summary>
        Property Approvato As approvazioneProject Implements ITicket.Approvato

        Property Argomento As String Implements ITicket.Argomento

        Property Avanzamento As Integer Implements ITicket.Avanzamento

        Property AzioneCorrettiva As String Implements ITicket.AzioneCorrettiva

        Property AzionePreventiva As String Implements ITicket.AzionePreventiva

        Property Chiave As Integer Implements ITicket.Chiave

        Property CodColorePers As Integer Implements ITicket.CodColorePers

        Property CodiceElemento As String Implements ITicket.CodiceElemento

        Property CodiceProdotto As String Implements ITicket.CodiceProdotto


        Property CodIconaArgomentoPers As Integer Implements ITicket.CodIconaArgomentoPers

        Property CodIconaTipologiaPers As Integer Implements ITicket.CodIconaTipologiaPers

        Property DataAzCorAtt As Integer Implements ITicket.DataAzCorAtt

        Property DataAzCorPrev As Integer Implements ITicket.DataAzCorPrev

        Property DataAzCorVer As Integer Implements ITicket.DataAzCorVer

        Property DataAzPrevAtt As Integer Implements ITicket.DataAzPrevAtt

        Property DataAzPrevPrev As Integer Implements ITicket.DataAzPrevPrev

        Property DataAzPrevVer As Integer Implements ITicket.DataAzPrevVer

        Property DataFinePrevista As Integer Implements ITicket.DataFinePrevista

        Property DataImmissione As Date Implements ITicket.DataImmissione

        Property DataInizioPrevista As Integer Implements ITicket.DataInizioPrevista

        Property Descrizione As String Implements ITicket.Descrizione

        Property DittaOrigine As String Implements ITicket.DittaOrigine

        Property GruppoAssegnato As String Implements ITicket.GruppoAssegnato

        Property Impianto As String Implements ITicket.Impianto

        Property InUse As Boolean Implements ITicket.InUse

        Property KTicketOrigineCopia As Integer Implements ITicket.KTicketOrigineCopia

        Property ListaGGLavorativiConfAlert As String Implements ITicket.ListaGGLavorativiConfAlert

        Property Numero As String Implements ITicket.Numero

        Property Oggetto As String Implements ITicket.Oggetto

        Property OrdineCompletamento As Integer Implements ITicket.OrdineCompletamento

        Property OreTeoriche As Decimal Implements ITicket.OreTeoriche

        Property Priorita As Priorita Implements ITicket.Priorita

        Property Reparto As String Implements ITicket.Reparto

        Property Ricorsivo As Ricorsivo Implements ITicket.Ricorsivo

        Property Stato As String Implements ITicket.Stato

        Property StatoTicket As StatoPrj Implements ITicket.StatoTicket

        Property TicketOrigine As Integer Implements ITicket.TicketOrigine

        Property Tipo As String Implements ITicket.Tipo

        Property UserAzCor As String Implements ITicket.UserAzCor

        Property UserAzPrev As String Implements ITicket.UserAzPrev

        Property UserInUse As String Implements ITicket.UserInUse

        Property UtenteAssegnato As String Implements ITicket.UtenteAssegnato

        Property UtenteImmissione As String Implements ITicket.UtenteImmissione

        Property UtentiCoinvolti As String Implements ITicket.UtentiCoinvolti

        Property VersioneCopia As Integer Implements ITicket.VersioneCopia
        ''' <summary>
        ''' This is a public field rather than an ITicket member, so code working through the
        ''' interface cannot reach it. It is Nothing until assigned, and copies of the structure
        ''' share the same list instance.
        ''' </summary>
        Public ParametriAgg As List(Of ParametroAggiuntivoTicketSave)
        Property Milestone As Boolean Implements ITicket.Milestone
    End Structure


End Class
