' Loads a whitespace-separated text file of 3D points and builds Nurbs surfaces from them. Each
' point is scaled by 500, and every complete run of 16 points is passed to AddShape in transposed
' 4×4 order. A non-empty row that does not split into exactly three fields raises
' InvalidDataException.
Option Explicit On
Option Strict On

Imports System
Imports System.IO

Namespace N3DShape

Public Class NurbsLoadPts
    Inherits Nurbs

    ' ====================================================================================
    ' CONSTRUCTOR
    ' ====================================================================================
    Public Sub New()
        MyBase.New()
    End Sub

	Public Sub New(ByVal iDettaglio As Integer)
		' The detail value is passed unchanged to the Nurbs base constructor.
		MyBase.New(iDettaglio)
	End Sub

    Public Sub Load(ByVal strFileName As String)

		' Load file
		Dim objStreamReader As StreamReader
		Dim strIn As String
		Dim strPts() As Point3D
		Dim strFile() As String
		Dim strRow As String
		Dim strTmp() As String
		Dim lBound2 As Integer, lRow As Integer

		' Apre il file
		objStreamReader = New StreamReader(strFileName)
		strIn = objStreamReader.ReadToEnd
		objStreamReader.Close()

		' Modifica il file per eliminare i carriage returns
		strIn = Replace(strIn, Chr(10), Chr(9), 1, -1, CompareMethod.Binary)
		strIn = Replace(strIn, Chr(13), "", 1, -1, CompareMethod.Binary)

		' Carica le linee
		strFile = Split(strIn, Chr(9))

		' Da caricare deinde
		ReDim strPts(16)
		lBound2 = 0
		lRow = -1

		For Each strRow In strFile
			lRow = lRow + 1
			strRow = LTrim(RTrim(strRow))
			If strRow <> "" Then
				' Divide gli elementi
				lBound2 = lBound2 + 1

				' Split with no delimiter breaks on single spaces, so repeated spaces produce
				' empty fields and the row fails the length-3 test.
				strTmp = Split(strRow)

				If strTmp.Length = 3 Then
					' For example, the row "0.2 1 -0.5" stores the point (100, 500, -250).
					strPts(lBound2).X = CSng(Val(strTmp(0)) * 500)
					strPts(lBound2).Y = CSng(Val(strTmp(1)) * 500)
					strPts(lBound2).Z = CSng(Val(strTmp(2)) * 500)

					If lBound2 = 16 Then
						' Points are read row-major and passed column-major: points 1, 5, 9 and 13
						' go first, then 2, 6, 10 and 14, and so on. Points after the last full
						' group of 16 are not added.
						Call Me.AddShape( _
						strPts(1), strPts(5), strPts(9), strPts(13), _
						strPts(2), strPts(6), strPts(10), strPts(14), _
						strPts(3), strPts(7), strPts(11), strPts(15), _
						strPts(4), strPts(8), strPts(12), strPts(16))
						lBound2 = 0
					End If
				Else
					Throw New InvalidDataException("File malformato")    ' #Errore file malformato
				End If
			End If
		Next strRow

	End Sub
End Class
End Namespace
