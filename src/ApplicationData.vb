Imports System.Data
Imports System.IO
Public Class ApplicationData

    Dim msAppPath As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)

    Dim xsdApplicationData As String = msAppPath & "\Callingcard.xsd"
    Dim xmlApplicationData As String = msAppPath & "\Callingcard.xml"
    Public Function GetAll() As DataSet
        Dim mds_ApplicationData As DataSet

        '* create new dataset
        mds_ApplicationData = New DataSet

        '* read schema into dataset
        Try
            mds_ApplicationData.ReadXmlSchema(xsdApplicationData)

        Catch ex As Exception
            Cursor.Current = Cursors.Default
            MessageBox.Show("Can't find schema file 'Callingcard.xsd' at '" & msAppPath & "\', please copy the file to this location and try again!", _
                            "File Missing", MessageBoxButtons.OK, _
                            MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)

            Application.Exit()

        End Try

        '* try to read xml data into dataset
        Try
            mds_ApplicationData.ReadXml(xmlApplicationData)
        Catch
        End Try

        Return mds_ApplicationData

    End Function

    Public Function Add(ByVal sName As String, ByVal sAccessNo As String, ByVal sPin As String, ByVal Pause1 As Integer, ByVal pause2 As Integer, ByVal sPrefix As String, ByVal iDialSeq As Integer) As Integer
        Dim mds_ApplicationData As New DataSet
        Dim drnewrow As DataRow

        '* read schema into dataset
        mds_ApplicationData.ReadXmlSchema(xsdApplicationData)

        '* try to read XML file into dataset; one that is there but can't be read is kept as it is
        Try
            mds_ApplicationData.ReadXml(xmlApplicationData)
        Catch ex As Exception
            If File.Exists(xmlApplicationData) Then
                MsgBox(ex.Message, vbExclamation + vbOKOnly, "Error")
                Return -1
            End If
        End Try

        Try
            '* initialise new data row with schema of dataset...
            drnewrow = mds_ApplicationData.Tables.Item("CallingCard").NewRow

            '* ...assign values to respective columns
            drnewrow("name") = sName
            drnewrow("accessnumber") = sAccessNo
            drnewrow("pin") = sPin
            drnewrow("pause1") = Pause1
            drnewrow("pause2") = pause2
            drnewrow("prefix") = sPrefix
            drnewrow("dialsequence") = iDialSeq
            '* add new row to dataset
            mds_ApplicationData.Tables.Item("CallingCard").Rows.Add(drnewrow)

            '* accept changes
            mds_ApplicationData.AcceptChanges()

            '* save dataset
            mds_ApplicationData.WriteXml(xmlApplicationData)

            '* return key to calling method
            Return drnewrow("key")
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation + vbOKOnly, "Error")
            Return -1
        End Try

    End Function
 
    Public Function ClearAll() As Boolean
        Try
            System.IO.File.Delete(xmlApplicationData)
            Return True
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation + vbOKOnly, "Error")
            Return False
        End Try
    End Function

    Public Function Edit(ByVal iKey As Integer, ByVal sName As String, ByVal sAccessNo As String, ByVal sPin As String, ByVal Pause1 As Integer, ByVal Pause2 As Integer, ByVal sPrefix As String, ByVal iDialSeq As Integer) As Boolean
        Dim mds_ApplicationData As DataSet
        Dim mdrEdit As DataRow()

        '* read schema into dataset
        mds_ApplicationData = New DataSet
        mds_ApplicationData.ReadXmlSchema(xsdApplicationData)

        Try
            '* try to read XML file into dataset
            mds_ApplicationData.ReadXml(xmlApplicationData)

            '* find key passed in function call...
            mdrEdit = mds_ApplicationData.Tables.Item("CallingCard").Select("key='" & iKey & "'")

            mdrEdit(0).BeginEdit()
            '* ...assign new values to respective columns
            mdrEdit(0).Item("name") = sName
            mdrEdit(0).Item("accessnumber") = sAccessNo
            mdrEdit(0).Item("pin") = sPin
            mdrEdit(0).Item("pause1") = Pause1
            mdrEdit(0).Item("pause2") = Pause2
            mdrEdit(0).Item("prefix") = sPrefix
            mdrEdit(0).Item("dialsequence") = iDialSeq
            mdrEdit(0).EndEdit()

            '* accept changes
            mds_ApplicationData.AcceptChanges()

            '* save dataset
            mds_ApplicationData.WriteXml(xmlApplicationData)

            Return True
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation + vbOKOnly, "Error")
            Return False
        End Try

    End Function
    Public Function Delete(ByVal dataKey As Integer) As Boolean
        Dim dsData As DataSet
        Dim thisrow As DataRow()

        dsData = New DataSet
        dsData.ReadXmlSchema(xsdApplicationData)

        Try
            '* try to read XML file into dataset
            dsData.ReadXml(xmlApplicationData)


            '* find key passed in function call
            thisrow = dsData.Tables.Item("CallingCard").Select("key='" & dataKey & "'")

            '*delete row
            thisrow(0).Delete()

            '* accept changes
            dsData.AcceptChanges()

            '* save dataset
            dsData.WriteXml(xmlApplicationData)

            Return True

        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation + vbOKOnly, "Error")
            Return False
        End Try

    End Function


    Public Function GetRow(ByVal iKey As Integer) As DataRow
        Dim dsData As DataSet
        Dim filteredrow As DataRow()

        '* create new dataset
        dsData = New DataSet

        Try
            '* read schema into dataset
            dsData.ReadXmlSchema(xsdApplicationData)

            '* try to read data file into dataset
            dsData.ReadXml(xmlApplicationData)

            '* return row with key value = iKey
            filteredrow = dsData.Tables.Item("CallingCard").Select("key='" & iKey & "'")
            If filteredrow.Length > 0 Then
                Return filteredrow(0)
            Else
                Return Nothing
            End If

        Catch exc As Exception
            MsgBox(exc.Message, vbExclamation + vbOKOnly, "Error")
            Return Nothing
        End Try
    End Function

End Class
