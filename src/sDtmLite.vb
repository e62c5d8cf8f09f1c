''' <summary>
''' A light terrain model whose triangles refer to vertices by id. initialize turns those ids into
''' positions in vertexList.
''' </summary>
Public Class sDtmLite

    Public Property vertexList As List(Of sDtmVertexL) = New List(Of sDtmVertexL)
    Public Property triangleList As List(Of sDtmTriangleL) = New List(Of sDtmTriangleL)
    ''' <summary>
    ''' This is Friend, so XmlSerializer skips it. It is rebuilt from the vertex names after an
    ''' import.
    ''' </summary>
    Friend Property vertexDictionary As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
    Public Property initialized As Boolean = False

    ''' <summary>
    ''' Αναριθμεί τους κόμβους από το 0 και ενημερώνει αντίστοιχα τους δείκτες των τριγώνων.
    ''' </summary>
    ''' <returns>true αν κάποιο τρίγωνο αναφέρεται σε κόμβο που δεν υπάρχει</returns>
    Friend Function initialize() As Boolean

        Dim redefinitionMatrix As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)

        Dim retVal As Boolean = False

        ' 01η φάση επεξεργασίας: ΑΝΑΠΡΟΣΑΡΜΟΓΗ DEFINITION MATRIX
        For vertexIndice = 0 To vertexList.Count - 1

            ' απόκτηση τρέχοντος indice
            Dim gp As sDtmVertexL = vertexList(vertexIndice)

            ' Add throws on a duplicate id. The exception leaves initialize with the earlier
            ' vertices already renumbered and no triangle updated.
            redefinitionMatrix.Add(gp.id, vertexIndice)

            ' νέος δείκτης του κόμβου
            gp.id = vertexIndice

        Next

        ' 02η φάση επεξεργασίας: ΕΠΑΝΑΠΡΟΣΔΙΟΡΙΣΜΟΣ TRIANGLE LIST
        For Each triangle As sDtmTriangleL In triangleList
            Dim triangleV0 As Integer = triangle.v0
            Dim triangleV1 As Integer = triangle.v1
            Dim triangleV2 As Integer = triangle.v2

            ' A triangle that names an unknown id stays in the list partly updated, because the
            ' corners before the missing one already hold new indices.
            Try
                ' ανάθεση από πίνακα ισοδυναμίας
                triangle.v0 = redefinitionMatrix.Item(triangleV0)
                triangle.v1 = redefinitionMatrix.Item(triangleV1)
                triangle.v2 = redefinitionMatrix.Item(triangleV2)

            Catch ex As Exception
                retVal = True

                Continue For
            End Try
        Next

        ' The dictionary stores positions, which equal ids only after the renumbering above.
        generateVertexDictionary()

        ' initialized stays False if any triangle failed. Running initialize again after a full
        ' pass maps each id to itself.
        If Not retVal Then
            Me.initialized = True
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Παράγει τον vertex Dictionary χρησιμοποιώντας το όνομα του Vertex σαν key.
    ''' </summary>
    ''' <returns>false</returns>
    Friend Function generateVertexDictionary() As Boolean
        ' σβήσιμο του vertexDictionary εάν υπάρχει
        vertexDictionary.Clear()

        ' προστίθενται μόνο κόμβοι με μη κενό και μοναδικό όνομα
        For i As Integer = 0 To Me.vertexList.Count - 1
            ' The first vertex with a given name wins, so later vertices with the same name cannot
            ' be found by name.
            Dim vertex0 = vertexList(i)

            ' Προσθήκη στο dictionary με βάση το name
            If vertex0.name <> "" AndAlso Not vertexDictionary.ContainsKey(vertex0.name) Then
                vertexDictionary.Add(vertex0.name, i)
            End If
        Next

        Return False
    End Function

    Public Function getVertexByIndex(ByVal index As Integer) As sDtmVertexL
        If index >= 0 And index < vertexList.Count Then
            Return vertexList(index)
        End If

        Return Nothing
    End Function

    Public Function getVertexByName(ByVal vertexName As String) As sDtmVertexL
        If vertexDictionary.ContainsKey(vertexName) Then
            Return getVertexByIndex(vertexDictionary(vertexName))
        End If

        Return Nothing
    End Function

    Public Function getTriangle(ByVal index As Integer) As Object
        If index >= 0 And index < triangleList.Count Then
            Return triangleList(index)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' H μέθοδος αποθηκεύει ως xml το DTM object. Ιδιαίτερα χρήσιμο για exports
    ''' </summary>
    Friend Function exportToXML(ByVal filename As String) As Boolean
        Try
            Dim writer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(Me.GetType)
            Using file As New System.IO.StreamWriter(filename)
                writer.Serialize(file, Me)
            End Using
            Return True

        Catch ex As Exception
            Beep()
            Return False
        End Try

    End Function


    ''' <summary>
    ''' H μέθοδος εισάγει ως xml το DTM object. Ιδιαίτερα χρήσιμο για imports
    ''' </summary>
    Friend Function importFromXML(ByVal filename As String) As Boolean
        Try
            Dim reader As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(Me.GetType)
            Dim dtm As sDtmLite
            Using file As New System.IO.StreamReader(filename)
                dtm = CType(reader.Deserialize(file), sDtmLite)
            End Using

            ' initialized is left as it was and the ids are not renumbered, so initialize is still
            ' needed when the file holds ids that are not positions.
            Me.vertexList = dtm.vertexList
            Me.triangleList = dtm.triangleList

            generateVertexDictionary()

            Return True

        Catch ex As Exception

            ' Any error returns False without a beep.
            Return False
        End Try

    End Function


End Class
