' Runs the server-side migration service on the step's input text and takes the returned document
' as the step's output. Execute loads oTextIn as XML, calls RSWAD_WEBPUB_CALL_SERVICE with action
' MIGRATEDOC and passes the result or exception to the RFC message display. It then loads the
' returned XMPOUT, falling back to the input when that fails.
Option Explicit On

Imports System.Windows.Forms  'um ex auszulösen
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.wad.WADServices
Imports System.Diagnostics


Namespace T32T
	Friend Class ConversionStepMIGJAVA
		Inherits ConversionStep

		''' <summary>
		''' Initialise step .
		''' </summary>
		Public Sub New(ByVal iNo As Integer, _
			ByVal idtaSteplist As CONVERSIONLOG.CONVERSIONSTEPDataTable, _
			ByVal iTraceSW As TraceSwitch)

			Init(iNo, "Migration Transform: Server Conversion", idtaSteplist, iTraceSW)

		End Sub

		Friend Overrides Function Execute() As Boolean

			ResetList()
			Dim xmldoc As New BExXMLServices.BExXMLDoc
			xmldoc.LoadXml(oTextIn)

			Dim iState As Integer = 0
			Dim iMsg As String = ""

			Dim iStartAction As String = "MIGRATEDOC"
			Dim DOCBYB64_STRING As String = oTextIn
			Dim iReturnStatus As String = ""
			Dim iReturnCode As String = ""
			Dim iMesg As String = ""
			Dim DOCNAME As String
			Dim rfcMsgTable As New RSWAD.BICS_PROV_T_MESSAGE
			Dim Parametered As String
			Dim XMPOUT As String = ""
			'run migration rfc:
			appl.State.ServerCall("RSWAD.RSWAD_WEBPUB_CALL_SERVICE", Nothing)
			' ServerCall before and Free after bracket the remote call, and Free is reached even
			' when the call throws because the Catch handles the exception.
			Try
				CommunicationFactory.RSWAD.RSWAD_WEBPUB_CALL_SERVICE(iStartAction, iReturnStatus, iMesg, _
						iReturnCode, DOCBYB64_STRING, iMsg, Parametered, DOCNAME, XMPOUT, _
						iState, rfcMsgTable)
				WADRFCMessageDisplay.processRFCResult(rfcMsgTable, iState, Parametered, "RSWAD_WEBPUB_CALL_SERVICE")
			Catch ex As Exception
				iState = WADRFCMessageDisplay.ProcessRFCException(ex, iState, "RSWAD_WEBPUB_CALL_SERVICE")
				Log.Debug.Exception("JSP-Conversion: ", ex)
			End Try

			appl.State.Free()
			If iState <> 0 Then
				' error message displayed
			End If
			'always update originating doc, even on error !!!
			Try
				' This runs even when iState reports an error, so output is produced either way.
				xmldoc.LoadXml(XMPOUT)
			Catch ex As Exception
				Log.Debug.Fail("WHYTHIS", "")
				Log.Debug.Exception("Conversion MIGJAVA " & DOCNAME, ex)
				' On any load failure the output is the input, re-indented.
				xmldoc.LoadXml(oTextIn)
			End Try

			oTextOut = xmldoc.ToIndentString
			oState = IWADConversion.EnumState.Executed

		End Function


	End Class

End Namespace
