Imports System.IO
''' <summary>
''' Finds the nearest postcode to a point and remembers which CSV file gave the last match, so that
''' nearby lookups read only that one file.
''' </summary>
Public Class clsPostCodeFinder
    Private _sDataFolder As String
    Private _sLastFile As String

    ''' <summary>
    ''' Returns the postcode of the nearest line in one CSV file. On return dDistance is -1 if the
    ''' file holds no lines.
    ''' </summary>
    Private Function FindInSingleFile(dX As Double, dY As Double, sCSV As String, ByRef dDistance As Double) As String
        'Find the closest entry in this file and return its distance, -1 if the file holds none
        Dim dBestDistance As Double
        Dim dThisDistance As Double
        Dim sRet As String = ""
        Dim sLine As String
        Dim sFields() As String
        Dim dOddsX As Double
        Dim dOddsY As Double

        dBestDistance = -1
        Using strRead As New StreamReader(sCSV)
            Do
                sLine = strRead.ReadLine
                If sLine Is Nothing Then
                    Exit Do
                End If
                ' Each line needs at least four comma fields: the postcode in field 0 and X and Y in
                ' fields 2 and 3.
                sFields = sLine.Split(","c)
                dOddsX = pelritoUtils.toDouble(sFields(2))
                dOddsY = pelritoUtils.toDouble(sFields(3))
                dThisDistance = pelritoMaths.GetDist(dX, dY, dOddsX, dOddsY)
                ' The -1 sentinel makes the first line always win. Strict < keeps the earliest line
                ' when distances tie.
                If (dThisDistance < dBestDistance) Or (dBestDistance = -1) Then
                    dBestDistance = dThisDistance
                    sRet = sFields(0).Replace("""", "")
                End If
            Loop
        End Using

        dDistance = dBestDistance
        Return sRet

    End Function

    Private Function FindInAllFiles(dX As Double, dY As Double, ByRef sFoundInCSV As String) As String
        'Search all files in the data folder for the closest
        Dim sRet As String = ""
        Dim sThis As String
        Dim dDistance As Double
        Dim dThisDistance As Double

        For Each sFILE As String In Directory.GetFiles(_sDataFolder, "*.csv")
            sThis = FindInSingleFile(dX, dY, sFILE, dThisDistance)
            ' The first file is always taken because sRet is still empty. Later files replace it
            ' only when strictly closer; a file with no lines (distance -1) never does.
            If (sRet = "") Or (dThisDistance >= 0 And dThisDistance < dDistance) Then
                sRet = sThis
                dDistance = dThisDistance
                sFoundInCSV = sFILE
            End If
        Next

        Return sRet

    End Function


    Public Function FindPostCode(dX As Double, dY As Double) As String
        Dim sFoundInCSV As String = ""
        Dim sPostCode As String = ""
        Dim dDistance As Double

        dDistance = 0
        If _sLastFile <> "" Then
            ' If the remembered file gives a match under 1000 (in GetDist's units), the folder
            ' scan is skipped; a remembered file with no lines (distance -1) gives none.
            sPostCode = FindInSingleFile(dX, dY, _sLastFile, dDistance)
            'If close to previous postcode odds, then just use this
            If dDistance >= 0 And dDistance < 1000 Then
                Return sPostCode

            End If
        End If

        sPostCode = FindInAllFiles(dX, dY, sFoundInCSV)
        ' When the folder has no CSV files, this resets the remembered file to "", so the next
        ' call scans again.
        _sLastFile = sFoundInCSV
        Return sPostCode
    End Function

    Public Sub New(sFolder As String)

        _sDataFolder = sFolder

    End Sub
End Class
