Option Explicit On

Imports System.Text.RegularExpressions
Imports System.Collections
Imports System.Collections.Specialized
Imports System.Diagnostics
Imports System.Windows.Forms  'um ex auszulösen

Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl

Namespace T32T
	''' <summary>
	''' Converts the bi:tags> and JSP elementless style blocks into 
	''' bi:root elementstyle blocks with appropriate namespace declarations 
	''' </summary>
	''' <remarks>
	''' Inserts the xmlns balance of
	''' xmlns:bi="http://xml.sap.com/2005/01/bi/wad/bisp">&lt;bi:root xmlns:bi="http://xml.sap.com/2005/01/bi/wad/bisp" .. prefix >
	''' traced namespaces, maybe found in the BEx Web Template, usually xmlns:jsp=&quot;http://java.sun.com/JSP/Page&quot; is traced.
	''' This covers inblock commands and all other JSP code. 
	''' Will also create a bi:root around &lt;bi:bisp> tags. 
	''' </remarks>
	Friend Class ConversionStepInsertRoot
		Inherits ConversionStep
#Region "DECLARATIONS AND CLASS VARIABLES"
		''' <summary>
		''' Maps prefix to namespace and must be filled before Execute. This step also adds or
		''' overwrites bi and jsp in it. StringDictionary keys are case-insensitive and enumerate in
		''' lower case.
		''' </summary>
		Friend PrefixesHash As New System.Collections.Specialized.StringDictionary
		''' <summary>
		''' These values for bi are mapped to the bisp namespace without a warning.
		''' </summary>
		Public Const cBIJSPTLDURN As String = "urn:jsptld:com.sap.ip.bi.template.nw70.tld"
		Public Const cBIJSPTLD As String = "com.sap.ip.bi.template.nw70.tld"
		Public Const cBIJSPTLD2 As String = "bitld"
#End Region
#Region "INITIALISATION"
		''' <summary>
		''' Initialise step .
		''' </summary>
		Public Sub New(ByVal iNo As Integer, _
			ByVal idtaSteplist As CONVERSIONLOG.CONVERSIONSTEPDataTable, _
			ByVal iTraceSW As TraceSwitch)

			Init(iNo, "INSERTROOT", idtaSteplist, iTraceSW)

		End Sub

#End Region

		''' <summary>
		''' Create Bispnode and insert namespace prefxes that were accumulated so far.
		''' </summary>
		''' <remarks>
		''' Namespaces cumulated : xmlns:bi="http://xml.sap.com/2005/01/bi/wad/bisp" and so on
		''' are not properly written, therefore here a (bi:)bisp node insertion and
		''' namespace cumulation occurs.</remarks>
		Friend Overrides Function Execute() As Boolean

			ResetList()
			Log.Debug.Assert(PrefixesHash IsNot Nothing, "SET PREFIXESHASH!", "")

			Dim lPrior As String
			Dim lStep As String = oTextIn

			'changed for JSPds URNs 041121
			'Care for well known bi: urn: mutiple instances replaced by urn.jsptld
			'Verify "jsp" is the JSP/Page urn (and nothing else)
			If Not PrefixesHash.ContainsKey("bi") Then
				PrefixesHash.Add("bi", "http://xml.sap.com/2005/01/bi/wad/bisp")
			ElseIf PrefixesHash("bi") <> "http://xml.sap.com/2005/01/bi/wad/bisp" Then
				' A different bi value is only reported here; it is replaced in the loop below.
				If Not BExTrace.TrcBatch.TraceError Then
					Message.MsgBox("Replacing unknown bi urn " & PrefixesHash("bi") & " with " & "http://xml.sap.com/2005/01/bi/wad/bisp", MsgBoxStyle.OkOnly, Nothing)
				End If
				Log.Push("Replacing unknown bi urn " & PrefixesHash("bi") & " with " & "http://xml.sap.com/2005/01/bi/wad/bisp")
			End If

			If Not PrefixesHash.ContainsKey("jsp") Then
				PrefixesHash.Add("jsp", "http://java.sun.com/JSP/Page")
			Else
				If PrefixesHash("jsp") <> "http://java.sun.com/JSP/Page" Then
					If Not BExTrace.TrcBatch.TraceError Then
						Message.MsgBox("Replacing unknown JSP urn " & PrefixesHash("jsp") & " with " & "http://java.sun.com/JSP/Page", MsgBoxStyle.OkOnly, Nothing)
					End If
					Log.Push("Replacing unknown JSP urn " & PrefixesHash("jsp") & " with " & "http://java.sun.com/JSP/Page")
				End If
				' StringDictionary.Add throws on an existing key, hence the Remove first.
				' Afterwards jsp always holds the JSP/Page URI.
				PrefixesHash.Remove("jsp")
				PrefixesHash.Add("jsp", "http://java.sun.com/JSP/Page")

			End If


			' The whole text is wrapped only when no bi:bisp start tag exists. The
			' wrapper carries the HTML 4.0 default namespace.
			Dim supreg As New Regex("<bi:bisp(?=[\s/>])([^>]*)>")
			If Not supreg.Match(lStep).Success Then
				lPrior = lStep
				lStep = "<bi:bisp xmlns=""http://www.w3.org/TR/REC-html40"">" & vbCrLf & lStep & vbCrLf & _
					"</bi:bisp>"
				RecordStep(oTraceSW, IWADConversionStep.EnumStepState.OK, " bi:bisp inserted: ", 0, 0, 0, _
							10, lPrior, lStep, "")

			End If


			' The lookahead keeps longer tag names such as bi:bispx from matching. Group 1 is the
			' attribute text of the first bi:bisp tag and may be empty.
			Dim Bispreg As New Regex("<bi:bisp(?=[\s/>])([^>]*)>")
			Dim BispDetail As Match = Bispreg.Match(lStep)
			Log.Debug.Assert(BispDetail.Success, "No information provided", "")

			'get the existing attributes
			Dim StaticPart As String = BispDetail.Groups(1).Value

			For Each key As String In PrefixesHash.Keys
				Dim lns As String = PrefixesHash(key)

				'mapping to 'http://xml.sap.com/2005/01/bi/wad/bisp' done now already 
				If key = "bi" AndAlso lns <> "http://xml.sap.com/2005/01/bi/wad/bisp" Then
					If lns <> cBIJSPTLD AndAlso _
							lns <> cBIJSPTLD2 AndAlso _
							lns <> cBIJSPTLDURN Then
						Message.MsgBox("Template namespace bi: mapped to unknown namespace, please relabel !", MsgBoxStyle.OkOnly, Nothing)
					End If
					lns = "http://xml.sap.com/2005/01/bi/wad/bisp"
				End If


				' Tag library names become URNs, e.g. "mytags.tld" becomes
				' "urn:jsptld:mytags.tld".
				If Not lns.StartsWith("urn:jsptld:") AndAlso _
						lns <> "http://xml.sap.com/2005/01/bi/wad/bisp" AndAlso _
						lns <> "http://java.sun.com/JSP/Page" Then
					lns = "urn:jsptld:" & lns
				End If

				Dim Newpart As String = "xmlns:" & key & "=""" & lns & """"

				'analyse old: old part: [group1]
				Dim looreg As New Regex(Regex.Escape("xmlns:" & key & "=""") & "([^""]*)""")
				Dim loomat As Match = looreg.Match(StaticPart)
				' An existing declaration is kept, with a warning if its URI differs, and no new
				' declaration is added for that prefix.
				If loomat.Success Then
					If loomat.Groups(1).Value <> lns Then
						Message.MsgBox("Warning, nonmatching Namespace: " & _
							"Source: " & loomat.Groups(1).Value & " <> " & lns, MsgBoxStyle.OkOnly, Nothing)
					End If

				Else
					StaticPart &= " " & Newpart
				End If

			Next

			lPrior = lStep
			' Only the attribute text is replaced, at the same index, so the rest of the template
			' is unchanged.
			lStep = lStep.Remove(BispDetail.Groups(1).Index, BispDetail.Groups(1).Length)
			lStep = lStep.Insert(BispDetail.Groups(1).Index, StaticPart)

			Dim iline As Integer
			Dim iPos As Integer
			BExTextServices.Index2LinePos(lPrior, BispDetail.Index, iline, iPos)
			RecordStep(oTraceSW, IWADConversionStep.EnumStepState.OK, "Namespaces inserted: " & _
						StaticPart, BispDetail.Index, iline, iPos, BispDetail.Length, _
						lPrior, lStep, BispDetail.Value)

			oTextOut = lStep

			oState = IWADConversion.EnumState.Executed
			Return True
		End Function


	End Class

End Namespace
