' Holds the display settings of a signature object in a report template. It converts them to and
' from the semicolon-separated string that the template stores as the object's parameters, and
' copies them onto a Logbook.Signature before drawing. GetParameters and SetParameters share one
' six-field order, so changing one means changing the other.
Imports System.ComponentModel
Imports System.Drawing

Namespace Alrevo.Printing
	Partial Public Class ListLabelLogbook
		Private Class SignatureParameters
			Private Const Sep As String = ";"

			''' <summary>
			''' Each DefaultValue matches the value set in New. A property grid compares against
			''' these attributes to mark and reset changed values, so both places must change
			''' together.
			''' </summary>
			<DefaultValue(True)>
			Public Property ShowBorder As Boolean
			<DefaultValue(False)>
			Public Property ShowSignHere As Boolean
			<DefaultValue(3)>
			Public Property PenThickness As Integer
			<DefaultValue(GetType(Color), "Black")>
			Public Property PenColor As Color
			<DefaultValue(50)>
			Public Property FontSizeSignHere As Integer
			<DefaultValue("Please sign here")>
			Public Property SignHereText As String

			Public Sub New()
				ShowBorder = True
				ShowSignHere = False
				PenThickness = 3
				PenColor = Color.Black
				FontSizeSignHere = 50
				SignHereText = "Please sign here"
			End Sub

			Public Function GetParameters() As String
				Dim sb As New System.Text.StringBuilder

				sb.Append(ShowBorder.ToString).Append(Sep)
				sb.Append(ShowSignHere.ToString).Append(Sep)
				sb.Append(PenThickness.ToString).Append(Sep)
				sb.Append(PenColor.ToArgb().ToString).Append(Sep)
				sb.Append(FontSizeSignHere.ToString).Append(Sep)
				sb.Append(SignHereText)

				Return sb.ToString
			End Function

			Public Sub SetParameters(Parameters As String)
				If Parameters.Length > 0 Then
					' The split count of 6 keeps any further semicolons inside the last field. For
					' example, "True;False;3;-16777216;50;Sign; here" gives SignHereText "Sign;
					' here". Any other part count leaves every property unchanged.
					Dim arr() As String = Parameters.Split(Sep.ToCharArray(), 6)

					If arr.Length = 6 Then
						ShowBorder = Boolean.Parse(arr(0))
						ShowSignHere = Boolean.Parse(arr(1))
						PenThickness = Integer.Parse(arr(2))
						PenColor = Color.FromArgb(Integer.Parse(arr(3)))
						FontSizeSignHere = Integer.Parse(arr(4))
						SignHereText = arr(5)
					End If
				End If
			End Sub

			Public Sub ApplySettings(clsSignature As Logbook.Signature)
				clsSignature.ShowBorder = ShowBorder
				clsSignature.ShowSignHere = ShowSignHere
				clsSignature.SignatureThickness = PenThickness
				clsSignature.SignatureColor = PenColor
				clsSignature.SignHereFont = New Font(SystemFonts.MessageBoxFont.FontFamily, FontSizeSignHere)
				clsSignature.SignHereText = SignHereText
			End Sub

		End Class
	End Class
End Namespace
