Option Explicit On 
Imports System.Text.RegularExpressions
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl

Namespace J2T
    ''' <summary>
    ''' Wraps the page in a bi:bisp root when none is found, then adds an xmlns declaration to that
    ''' root for every prefix in PrefixesHash.
    ''' </summary>
    Friend Class ConversionStepInsertRoot
        Inherits ConversionStep

#Region "ATTRIBUTES"

        Public Const cBIURI As String = "http://xml.sap.com/2005/01/bi/wad/bisp"
        Public Const cBIJSPTLDURN As String = "urn:jsptld:com.sap.ip.bi.template.nw70.tld"
        Public Const cBIJSPTLD As String = "com.sap.ip.bi.template.nw70.tld"
        Public Const cBIJSPTLD2 As String = "bitld"
        Public Const cSUNJSPURN As String = "http://java.sun.com/JSP/Page"
        ''' <summary>
        ''' Must be set before Execute, which changes this dictionary itself: jsp and bi end up with
        ''' fixed namespaces.
        ''' </summary>
        Friend PrefixesHash As System.Collections.Specialized.StringDictionary

#End Region

        Public Sub New(ByVal iNo As Integer, ByVal idtaSteplist As CONVERSIONLOG.CONVERSIONSTEPDataTable, ByVal iTraceSW As TraceSwitch)

            Init(iNo, "INSERTROOT", idtaSteplist, iTraceSW)
        End Sub

        Friend Overrides Function Execute() As Boolean
            ResetList()

            Log.Debug.Assert(Not PrefixesHash Is Nothing, "SET PREFIXESHASH!", "")

            Dim lSuccess As Boolean
            Dim lStep As String = oTextIn
            Dim lInpat As String

            '''Check JSP urn, replace JSP root element
            If Not PrefixesHash.ContainsKey("jsp") Then
                PrefixesHash.Add("jsp", cSUNJSPURN)
            Else
                If PrefixesHash("jsp") <> cSUNJSPURN Then
                    If Not BExTrace.TrcBatch.TraceError Then
                        Message.MsgBox("Replacing unknown JSP urn " & PrefixesHash("jsp") & " with " & cSUNJSPURN, MsgBoxStyle.OkOnly, Nothing)
                    End If
                    Log.Push("Replacing unknown JSP urn " & PrefixesHash("jsp") & " with " & cSUNJSPURN)
                End If
                PrefixesHash.Remove("jsp")
                PrefixesHash.Add("jsp", cSUNJSPURN)
            End If

            'Insert namespaces into bi:bisp
            Dim lMatch As System.Text.RegularExpressions.Match
            'Make sure to have a detailed message box here
            Dim lrxbisp = New Regex("<bi:bisp(?=[\s/>])([^>]*)>") 'synchronize with BSPTag Constant

            If Not lrxbisp.Match(lStep).Success Then
                Dim lSave As String = lStep
                ' The whole text is wrapped, with CRLF around the original.
                lStep = "<bi:bisp>" & Chr(13) & Chr(10) & lStep & Chr(13) & Chr(10) & "</bi:bisp>"
                RecordStep(oTraceSW, IWADConversionStep.EnumStepState.OK, " bi:bisp inserted: ", 0, 0, 0, 10, lSave, lStep)
            End If

            'Make sure to have a detailed message box here
            Dim lrx = New Regex("<bi:bisp(?=[\s/>])([^>]*)>")
            lMatch = lrx.Match(lStep)
            Log.Debug.Assert(lMatch.Success, "No information provided", "")
            Dim lAttrStr As String = lMatch.Groups(1).Value
            For Each lprefix As String In PrefixesHash.Keys
                '''Insert namespace definition
                Dim lxmlnsvar As String
                Dim lns As String = PrefixesHash(lprefix)
                'Replace template tag prefixes by proper ns
                'bi may only exist once as Prefix -> delete any bi definition and recreate it
                If lprefix = "bi" AndAlso lns <> cBIURI Then
                    If lns <> cBIJSPTLD AndAlso lns <> cBIJSPTLD2 AndAlso lns <> cBIJSPTLDURN Then
                        Message.MsgBox("Template namespace bi: mapped to unknown namespace, please relabel !", MsgBoxStyle.OkOnly, Nothing)
                    End If
                    lns = cBIURI
                End If
                'Check if ns is an URN for any not yet converted TLD or template namespace, use urn please
                'It should be #jsp, #bisp, #standard or other taglib uri
                If Not lns.StartsWith("urn:jsptld:") AndAlso lns <> cBIURI AndAlso lns <> cSUNJSPURN Then
                    lns = "urn:jsptld:" & lns
                End If
                lxmlnsvar = "xmlns:" & lprefix & "=""" & lns & """"
                'xmlns:IPBISPGECK="http://xml.sap.com/2005/01/bi/wad/bisp"
                Dim lrxxmlns As New Regex(Regex.Escape("xmlns:" & lprefix & "=""") & "([^""]*)""")
                Dim lxlxmlnsmatch As Match = lrxxmlns.Match(lAttrStr)
                ' An existing declaration is kept as written even when it differs; only a warning
                ' is shown.
                If lxlxmlnsmatch.Success Then
                    If lxlxmlnsmatch.Groups(1).Value <> lns Then
                        Message.MsgBox("Warning, nonmatching Namespace: Source: " & lxlxmlnsmatch.Groups(1).Value & " <> " & lns, MsgBoxStyle.OkOnly, Nothing)
                    End If
                Else
                    lAttrStr = lAttrStr & " " & lxmlnsvar
                End If
            Next

            '''Remember the step text
            Dim P1 As String = lStep

            '''Replace the origin with the target
            lStep = lStep.Remove(lMatch.Groups(1).Index, lMatch.Groups(1).Length)
            lStep = lStep.Insert(lMatch.Groups(1).Index, lAttrStr)
            Dim lLine, lPos As Integer
            'Find the position of the replacementRecord the result
            BExTextServices.Index2LinePos(P1, lMatch.Index, lLine, lPos)
            RecordStep(oTraceSW, IWADConversionStep.EnumStepState.OK, "Namespaces inserted: " & lAttrStr, lMatch.Index, lLine, lPos, lMatch.Length, P1, lStep, lMatch.Value)

            oTextOut = lStep
            oState = IWADConversion.EnumState.Executed
            lSuccess = True
            Return lSuccess
        End Function

    End Class
End Namespace
