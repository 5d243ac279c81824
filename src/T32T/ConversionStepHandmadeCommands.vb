#Region "Imports"
Imports System.Windows.Forms  'um ex auszulösen
Imports com.sap.bi.et.common

Imports System.Diagnostics
Imports System.Text.RegularExpressions
Imports System.Collections

Imports System.Xml


#End Region

Namespace T32T
	''' <summary>
	''' Converts commands in handmade &lt;bi:bisp> expressions to  &lt;bi:jspattribute>   constructs.
	''' </summary>
	''' <remarks>
	''' This step is obsolete if the input is XML, i.e. if you use this after MIGCONV,
	''' where all Template code is converted to XML.
	''' (Must be left inline if T32T coding uses this and is not changed (not XML-based) 
	''' </remarks>
	Friend Class ConversionStepHandmadeCommands
		Inherits ConversionStep
#Region "INITIALISATION"
		''' <summary>
		''' Initialise step .
		''' </summary>
		Public Sub New(ByVal iNo As Integer, _
			ByVal idtaSteplist As CONVERSIONLOG.CONVERSIONSTEPDataTable, _
			ByVal iTraceSW As TraceSwitch)

			Init(iNo, "HandmadeCommands", idtaSteplist, iTraceSW)

		End Sub

#End Region

		''' <summary>
		''' Execute step on oTextIn, deliver oTextOut.
		''' </summary>
		''' <remarks></remarks>
		Friend Overrides Function Execute() As Boolean

			ResetList()

			Dim xmldoc As New BExXMLServices.BExXMLDoc
			' The input must be well-formed XML: LoadXml throws otherwise, and oTextOut is not
			' set.
			xmldoc.LoadXml(oTextIn)

			CommandsInAttributes(xmldoc.DocumentElement)

			oTextOut = xmldoc.ToIndentString

			oState = IWADConversion.EnumState.Executed
			Return True

		End Function
		''' <summary>
		''' For all elements in iel : CommandsInAttributes
		''' </summary>
		''' <param name="iel">Element to treat.</param>
		''' <remarks></remarks>
		Private Sub CommandsInAttributes(ByVal iel As XmlElement)
			Dim aline As XmlAttribute

			' Attributes are walked before children. The bi:attribute elements inserted for this
			' element are therefore already in ChildNodes when the loop below runs, and they are
			' walked as well.
			For Each aline In iel.Attributes
				CommandsInAttribute(aline)

			Next

			Dim n As XmlNode
			For Each n In iel.ChildNodes
				If TypeOf n Is XmlElement Then
					CommandsInAttributes(CType(n, XmlElement))

				End If
			Next

		End Sub

		''' <summary>
		''' If iAt contains a handmade command, rewrite it.
		''' </summary>
		''' <param name="iAt">The attribute to process.</param>
		''' <remarks></remarks>
		Private Sub CommandsInAttribute(ByVal iAt As XmlAttribute)
			Dim at As XmlAttribute = iAt
			Dim iPos As Integer
			Dim iAbort As Boolean
			Dim icommand As ArrayList
			Dim iName As String
			Dim iarg As String

			' at.Value is the parsed value, so an &amp; written in the template arrives here as a
			' plain & separator. Parsing starts at "cmd=", and any text before it is ignored.
			If at.Value.IndexOf("cmd=") >= 0 Then
				Dim iStart As Integer = at.Value.IndexOf("cmd=")

				iAbort = False

				icommand = New ArrayList

				'arglist absuchen
				iPos = iStart
				' Each round reads name=value and then needs an &. The first malformed piece or
				' missing & ends the loop, and pairs read so far are kept. Example:
				' "x?cmd=ldoc&template=T1&info='a&b'" yields (cmd, ldoc), (template, T1) and
				' (info, a&b).
				Do While Not iAbort AndAlso iPos < at.Value.Length

					'Argname suchen
					iName = GetName(at.Value, iPos, iAbort)

					'gleicheszeichen suchen
					If Not GobbleEqual(at.Value, iPos, iAbort) Then
						'sonst:ERROR (SERIOUS)
						iAbort = True

					Else
						'argwert holen
						iarg = GetArg(at.Value, iPos, iAbort)

					End If

					' A pair cut off by an error, such as an unclosed quote, is dropped.
					If Not iAbort Then
						'Name/Value merken
						icommand.Add(New String() {iName, iarg})
					End If

					'weiter, falls kein &-Zeichen mehr folgt klappts nicht
					If Not GobbleAmp(at.Value, iPos, iAbort) Then
						iAbort = True
					End If
					'loops back automatically
				Loop

				'und nu: in Attributform übertragen
				injectCommand(at, icommand)

			End If

		End Sub

		''' <summary>
		''' For this name, find out its length 
		''' </summary>
		''' <param name="iString">String to search in.</param>
		''' <param name="iPos">current Position, adjusted at return to point after name.</param>
		''' <param name="iAbort">error condition, if True txt of unexpected format</param>
		''' <returns>the name found</returns>
		''' <remarks></remarks>
		Private Function GetName(ByVal iString As String, ByRef iPos As Integer, ByRef iAbort As Boolean) As String
			Dim iStart As Integer

			If Not iString.Length > iPos Then
				'ex &-zeichen
				iAbort = True
				Return ""

			ElseIf iString.Substring(iPos).StartsWith("&") Then
				iAbort = True
				Return ""

			End If

			iStart = iPos

			' A quote where a name should start ends parsing.
			If iString.Substring(iPos).StartsWith("'") OrElse _
				iString.Substring(iPos).StartsWith("""") Then
				iAbort = True
				Return ""

			End If

			'NAME TO =-Zeichengefunden
			While iPos < iString.Length AndAlso iString(iPos) <> "'"c AndAlso _
					(Char.IsLetterOrDigit(iString(iPos)) OrElse _
					"_-".IndexOf(iString(iPos)) >= 0)
				' Names consist of letters, digits, "_" and "-". The first other character must be
				' "=".
				iPos += 1
			End While

			' If no "=" follows the name, this aborts. The leftover text is returned, but
			' GobbleEqual then fails, so the caller never records it.
			If iPos >= iString.Length Then
				iAbort = True
				Return iString.Substring(iStart)

			ElseIf iString(iPos) = "="c Then
				' If iPos already sits on "=", as in "&=x", an empty name is returned without
				' abort. injectCommand skips such pairs.
				Return iString.Substring(iStart, iPos - iStart)


			Else
				iAbort = True
				Return iString.Substring(iStart)

			End If

		End Function
		''' <summary>
		''' Gobble an Equalsign.
		''' </summary>
		''' <param name="iString">The string to work with.</param>
		''' <param name="iPos">Pos in iString adjusted.</param>
		''' <param name="iAbort">Adjusted to True on error.</param>
		''' <returns>False on error</returns>
		''' <remarks></remarks>
		Private Function GobbleEqual(ByVal iString As String, ByRef iPos As Integer, ByRef iAbort As Boolean) As Boolean

			' GobbleEqual and GobbleAmp never set iAbort themselves; the caller does so when they
			' return False.
			If iString.Length > iPos AndAlso iString(iPos) = "="c Then
				iPos += 1
				Return True

			Else
				Return False

			End If

		End Function
		''' <summary>
		''' Gobble an ampersand (&amp;)
		''' </summary>
		''' <param name="iString">The string to work with</param>
		''' <param name="iPos">Pos in iString adjusted.</param>
		''' <param name="iAbort">Adjusted to True on error.</param>
		''' <returns>False on error</returns>
		''' <remarks></remarks>
		Private Function GobbleAmp(ByVal iString As String, ByRef iPos As Integer, ByRef iAbort As Boolean) As Boolean

			If iString.Length > iPos AndAlso iString.Substring(iPos).StartsWith("&") Then
				iPos += "&".Length
				Return True

			Else
				Return False

			End If

		End Function

		''' <summary>
		''' Get an arg from string.
		''' </summary>
		''' <param name="iString">The String to work with</param>
		''' <param name="iPos">Pos in iString adjusted to point after arg.</param>
		''' <param name="iAbort">Adjusted to True on error.</param>
		''' <returns>The arg.</returns>
		''' <remarks></remarks>
		Private Function GetArg(ByVal iString As String, ByRef iPos As Integer, ByRef iAbort As Boolean) As String

			Dim iStart As Integer

			' An immediate "&" means an empty value. The & is left for GobbleAmp.
			If iString.Substring(iPos).StartsWith("&") Then
				Return ""

			End If

			iStart = iPos

			' Quoted values may contain "&". The quotes are stripped and iPos ends after the
			' closing quote. Example: "'ab'" read from 0 gives iStart 1, closing quote at 3, iPos
			' 4, and length 4-1-1 = 2, so the result is "ab".
			If iString.Substring(iPos).StartsWith("'") Then
				iStart = iPos + 1
				iPos = iStart

				While iPos < iString.Length AndAlso iString(iPos) <> "'"c
					iPos += 1
				End While

				' An unterminated quote aborts, and the caller drops the pair.
				If iPos >= iString.Length Then
					iAbort = True
					Return iString.Substring(iStart)

				Else
					iPos += 1
					Return iString.Substring(iStart, iPos - iStart - 1)

				End If

			ElseIf iString.Substring(iPos).StartsWith("""") Then
				iStart = iPos + 1
				iPos = iStart

				While iPos < iString.Length AndAlso iString(iPos) <> """"c
					iPos += 1
				End While

				If iPos >= iString.Length Then
					iAbort = True
					Return iString.Substring(iStart)

				Else
					iPos += 1
					Return iString.Substring(iStart, iPos - iStart - 1)

				End If

				'ufffff bis &
			Else
				' Unquoted values run to the next "&", which is left for GobbleAmp. At the end of
				' the text the rest becomes the value without abort, so a trailing "cmd=" gives an
				' empty value.
				iStart = iPos

				While iPos < iString.Length AndAlso Not iString.Substring(iPos).StartsWith("&")
					iPos += 1
				End While

				If iPos >= iString.Length Then
					Return iString.Substring(iStart)

				Else
					Return iString.Substring(iStart, iPos - iStart)

				End If
			End If

		End Function

		''' <summary>
		''' Insert cmd as jspattribute.
		''' </summary>
		''' <param name="iAT">The attribute to process.</param>
		''' <param name="iArgList">string,string</param>
		''' <remarks></remarks>
		Private Sub injectCommand(ByVal iAT As XmlAttribute, ByVal iArgList As ArrayList)
			' The new bi:attribute and the comment are both inserted as first child. The comment
			' therefore ends up before bi:attribute, and an element with several command
			' attributes gets the last one's block first. The original attribute is left on the
			' element.
			Dim eAttr As XmlElement = iAT.OwnerElement.OwnerDocument.CreateElement("bi", "attribute", "http://xml.sap.com/2005/01/bi/wad/bisp")

			'children:
			iAT.OwnerElement.InsertBefore(eAttr, iAT.OwnerElement.FirstChild)

			Dim eCmnt As XmlNode = iAT.OwnerElement.OwnerDocument.CreateComment(" MANUALWORK: Created for Attribute: which looks like a comment: " & _
				" " & iAT.Name & "=""" & iAT.Value & """")
			iAT.OwnerElement.InsertBefore(eCmnt, iAT.OwnerElement.FirstChild)

			eAttr.SetAttribute("name", iAT.Name)

			Dim ecmd As XmlElement = eAttr.OwnerDocument.CreateElement("bi", "command", "http://xml.sap.com/2005/01/bi/wad/bisp")
			' InsertBefore with Nothing as reference appends the node as last child.
			eAttr.InsertBefore(ecmd, Nothing)

			Dim iArg() As String
			For Each iArg In iArgList
				If iArg(0) <> String.Empty Then
					' The "cmd" name is matched case-insensitively, and its value, upper-cased,
					' becomes the command type. A later cmd pair overwrites an earlier one, and
					' the pair is still written as a param below.
					If iArg(0).ToLower = "cmd" AndAlso iArg(1) <> String.Empty Then
						ecmd.SetAttribute("type", iArg(1).ToUpper)
					End If

					Dim ep As XmlElement = eAttr.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
					ecmd.AppendChild(ep)
					' Param names are upper-cased and values kept as written. An empty value still
					' yields value="".
					ep.SetAttribute("name", iArg(0).ToUpper)
					If iArg(1) <> String.Empty Then
						ep.SetAttribute("value", iArg(1))

					Else
						'Leerstring
						ep.SetAttribute("value", "")
					End If
				End If
			Next

		End Sub


		''' <summary>
		''' Process a string similar to bi:attribute/bi:param[@name}[@value} (X=A&amp;y=b)+
		''' </summary>
		''' <param name="iString">The string to process.</param>
		''' <remarks></remarks>
		Private Sub ProcessCmd(ByVal iString As String)
			Dim m As Match
			'[@name="variable"][@value="3ABCDEF0123456789"]
			Dim iRegex As String = "^[A-Z0-9a-z_]=[^&'""]&amp;[A-Z0-9a-z]+"
			m = Regex.Match(iString, iRegex)
			If Not m.Success Then
				'marks all [@name=x][@value=y] AND () AND '' ascommands:
				iRegex = "^[A-Z0-9a-z_]=[^&'""]&[A-Z0-9a-z]+="
				m = Regex.Match(iString, iRegex)
				If m.Success Then

				End If
			End If
		End Sub

		Private Sub RecordEntry(ByVal iCount As Integer, ByVal lPrior As String, ByVal lStep As String, _
						 ByVal iMatch As Match, ByVal iComment As String)
			Dim j As Integer
			Dim k As Integer
			' Line and column are taken from lStep for the match index.
			BExTextServices.Index2LinePos(lStep, iMatch.Index, j, k)
			RecordStep(oTraceSW, IWADConversionStep.EnumStepState.OK, iComment, iMatch.Index, j, k, iMatch.Length, _
						lPrior, lStep, iMatch.Value)
		End Sub


		Private Function DoRegEx(ByVal iInput As String, ByVal iInpat As String, _
				 ByVal iRepat As String _
				 ) As String
			Dim r As Regex = New Regex(iInpat)
			Dim j As Integer = 0
			Dim m As Match

			'strings for this step:
			Dim lPrior As String
			Dim lStep As String = iInput


			' Each round replaces only the first match and rescans from the start. The cap of 100
			' rounds ends a replacement whose result matches again. Every round is logged as its
			' own entry.
			While r.Matches(lStep).Count > 0 And j < cEndlesslimit
				j += 1
				'try to match the whole again
				m = r.Match(lStep, 0)
				oCount += 1
				lPrior = lStep
				lStep = r.Replace(lStep, iRepat, 1, 0)
				'record entry
				RecordEntry(oCount, lPrior, lStep, m, "bi:jspattribute & " & m.Value)
			End While
			Return lStep

		End Function

		Private Function DoRegExEnc(ByVal iInput As String, ByVal iInpat As String, _
				 ByVal iRepat As String _
				 ) As String
			Dim r As Regex = New Regex(iInpat)
			Dim j As Integer = 0
			Dim m As Match

			'strings for this step:
			Dim lStep As String = iInput
			Dim lPrior As String

			While r.Matches(lStep).Count > 0 And j < cEndlesslimit
				j += 1
				'try to match the whole again
				m = r.Match(lStep, 0)
				oCount += 1
				lPrior = lStep
				If m.Success Then
					lStep = lStep.Remove(m.Index, m.Length)
					' Only the literal "$1" in iRepat is substituted here, with group 1 passed
					' through EscapingServices.EncStringUTF7.
					Dim lEnc As String = iRepat.Replace("$1", EscapingServices.EncStringUTF7(m.Groups(1).Value))
					lStep = lStep.Insert(m.Index, lEnc)
				End If
				lStep = r.Replace(lStep, iRepat, 1, 0)
				'record entry
				RecordEntry(oCount, lPrior, lStep, m, "bi:jspattribute & " & m.Value)
			End While
			Return lStep

		End Function

	End Class

End Namespace
