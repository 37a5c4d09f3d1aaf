' Loads station-tagged pose records from a comma-separated file into per-station lists, and picks
' records of one station by ID for drawing. DJposInit must run first: it sets the station count,
' six by default since ReadParam returns False, and creates an empty list and a zero counter per
' station, which DJposImport indexes by station number. Repeated imports append and keep numbering
' groups where the last stopped. DJposFilter rebuilds FilterData and Filter from the filled lists.
Imports System.Collections.Generic
Namespace Vision
Public Class DJpos
    Public Property Count() As Integer
        Get
            Return m_Count
        End Get
        Set(ByVal value As Integer)
            m_Count = value
        End Set
    End Property
    Private m_Count As Integer
    Public numOfStation As Integer
    Public startSign As Integer
    Public endSign As Integer
    ''' <summary>
    ''' Station number to that station's records in file order.
    ''' </summary>
    Public DJposData As New Dictionary(Of Integer, List(Of DJStruct))
    ''' <summary>
    ''' Station number to the count of status-1 records imported so far, which is the last group
    ''' number used there.
    ''' </summary>
    Public posNum_station As New Dictionary(Of Integer, Integer)
    Public FilterData As New List(Of DJStruct)
    Public Filter As List(Of DJposDraw)
    Public Property Filepath() As String
        Get
            Return m_Filepath
        End Get
        Set(ByVal value As String)
            m_Filepath = value
        End Set
    End Property
    Private m_Filepath As String
    Public ParamFilePath As String = AppDomain.CurrentDomain.BaseDirectory

    Private Function ReadParam() As Boolean

        Return False
    End Function

    Private Sub WriteParam()
        Dim s As String = ""

        Dim st As New System.IO.StreamReader(s)


    End Sub

    Public Sub SetParam()

    End Sub

    ''' <summary>
    ''' Discards every list and counter from earlier imports.
    ''' </summary>
    Public Sub DJposInit()
        DJposData.Clear()
        Me.Count = 0
        ' ReadParam returns False, so these defaults always apply, matching the six counters in
        ' DJposImport.
        If ReadParam() = False Then
            numOfStation = 6
            startSign = 1
            endSign = -1
        End If
        Dim PoseInStation As New List(Of DJStruct)
        posNum_station = New Dictionary(Of Integer, Integer)
        For i As Integer = 0 To numOfStation - 1
            DJposData.Add(i, PoseInStation)
            ' A fresh list after each Add gives every station its own instance; reusing one would
            ' make the stations share records.
            PoseInStation = New List(Of DJStruct)
            posNum_station.Add(i, 0)
        Next
    End Sub
    ''' <summary>
    ''' Returns FileErr when Filepath is unset or missing, FileRWErr when a kept line fails to
    ''' convert, and Success otherwise. Records added before a failing line remain.
    ''' </summary>
    Public Function DJposImport() As Result
        If Filepath Is Nothing Then Return Result.FileErr
        If System.IO.File.Exists(Filepath) = False Then Return Result.FileErr
        Dim st As New System.IO.StreamReader(Filepath, System.Text.Encoding.UTF8)
        Dim j, c0, c1, c2, c3, c4, c5 As Integer
        ' Counters start at each station's count of start records, the last group number used, so
        ' the numbers continue from earlier imports.
        c0 = posNum_station(0)
        c1 = posNum_station(1)
        c2 = posNum_station(2)
        c3 = posNum_station(3)
        c4 = posNum_station(4)
        c5 = posNum_station(5)
        While Not st.EndOfStream
            Dim v As String = st.ReadLine
            ' Columns are 0 time, 1 ID text, 2 station, 3 status, 4 to 8 coordinates and 9 an
            ' integer. Short lines, the header and lines with a non-numeric column 4 are skipped.
            Dim varray() As String = v.Split(",")
            If varray.Length < 10 Then Continue While
            If varray(0) = "Time" Then Continue While
            If IsNumeric(varray(4)) = False Then Continue While
            Try
                Dim ptime As DateTime = Convert.ToDateTime(varray(0))
                Dim pID As String = varray(1)
                If pID = "" Then Continue While
                Dim pStation As Integer = Convert.ToInt32(varray(2))
                Dim pStatus As Integer = Convert.ToInt16(varray(3))
                ' Status 1 starts a new group, and other statuses join the current one. For
                ' example, counter 3 with statuses 1, 0, 0, 1 gives groups 4, 4, 4, 5.
                Select Case pStation
                    Case 0
                        c0 = If(pStatus = 1, c0 + 1, c0)
                        j = c0
                    Case 1
                        c1 = If(pStatus = 1, c1 + 1, c1)
                        j = c1
                    Case 2
                        c2 = If(pStatus = 1, c2 + 1, c2)
                        j = c2
                    Case 3
                        c3 = If(pStatus = 1, c3 + 1, c3)
                        j = c3
                    Case 4
                        c4 = If(pStatus = 1, c4 + 1, c4)
                        j = c4
                    Case 5
                        c5 = If(pStatus = 1, c5 + 1, c5)
                        j = c5
                    ' Caught below, so an unknown station ends the import with FileRWErr.
                    Case Else
                        Throw New Exception("Station Is Not Match")
                End Select
                Dim pX As Double = Convert.ToDouble(varray(4))
                Dim pY As Double = Convert.ToDouble(varray(5))
                Dim pZ As Double = Convert.ToDouble(varray(6))
                Dim pU As Double = Convert.ToDouble(varray(7))
                Dim pV As Double = Convert.ToDouble(varray(8))
                Dim pXYZ As New XYZABC(pX, pY, pZ, pV, 0, pU, 0)
                Dim pID2 As Integer = Convert.ToInt32(varray(9))
                DJposData.Item(pStation).Add(New DJStruct(ptime, pID, j, pStation, pStatus, pXYZ, pID2))
                Me.Count += 1
                ' Kept in step with the local counter so the next import resumes the numbering.
                If pStatus = 1 Then posNum_station(pStation) += 1
            Catch
                st.Close()
                Return Result.FileRWErr
            End Try
        End While
        st.Close()
        Return Result.Success


    End Function

    ''' <summary>
    ''' A station outside 0 to numOfStation - 1 falls back to 0.
    ''' </summary>
    Public Function DJposFilter(ByVal station As Integer, ByVal ids As List(Of Integer)) As Result
        station = If(station >= 0 AndAlso station < numOfStation, station, 0)
        FilterData = New List(Of DJStruct)
        Filter = New List(Of DJposDraw)
        For Each id As Object In ids
            Dim ListPts As New List(Of XYZABC)
            Dim ListStatus As New List(Of StatusType)
            Dim ListIDString As New List(Of String)
            For i As Integer = 0 To DJposData.Item(station).Count - 1
                ' id is Object, so this comparison is resolved at run time.
                If DJposData.Item(station).Item(i).ID = id Then
                    FilterData.Add(DJposData.Item(station).Item(i))
                    ListPts.Add(DJposData.Item(station).Item(i).Pos)
                    ListStatus.Add(DJposData.Item(station).Item(i).Status)
                    ListIDString.Add(DJposData.Item(station).Item(i).IDString)
                End If
            Next
            ' IDs without records add nothing, but a repeated id adds its records again.
            If ListPts.Count <> 0 Then
                Filter.Add(New DJposDraw(ListPts, ListStatus, ListIDString, id + 1, station))
            End If
        Next
        Return Result.Success
    End Function

End Class

End Namespace
