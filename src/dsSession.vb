''' <summary>
''' A downloaded session: its header and its records.
''' </summary>
Public Class dsSession
    Inherits DataSet

    ''' <summary>
    ''' The properties below look these tables up by the name each passes to its base constructor.
    ''' If a name stopped matching "SessionHeader" or "SessionRecord", the lookup would find no
    ''' table and the property would return Nothing.
    ''' </summary>
    Public Sub New()
        Tables.Add(New SessionHeaderDataTable)
        Tables.Add(New SessionRecordDataTable)
    End Sub

    Public ReadOnly Property SessionHeader() As SessionHeaderDataTable
        Get
            Return CType(Tables("SessionHeader"), SessionHeaderDataTable)
        End Get
    End Property

    ''' <summary>
    ''' frmMain binds its grid to this table, so any row added or cleared here shows up in the grid.
    ''' </summary>
    Public ReadOnly Property SessionRecord() As SessionRecordDataTable
        Get
            Return CType(Tables("SessionRecord"), SessionRecordDataTable)
        End Get
    End Property

    ''' <summary>
    ''' The session, then the definitions of its five record fields.
    ''' </summary>
    Public Class SessionHeaderDataTable
        Inherits DataTable

        Public Sub New()
            MyBase.New("SessionHeader")
            Columns.Add("SessionKey", GetType(String))
            Columns.Add("SessionName", GetType(String))
            Columns.Add("SessionNumber", GetType(Integer))
            Columns.Add("DeviceNumber", GetType(Integer))
            Columns.Add("SessionDate", GetType(Date))
            Columns.Add("RecordCount", GetType(Integer))
            Columns.Add("Comment", GetType(String))
            ' Each pass adds six columns, so the five passes add 30 columns after the first 7,
            ' giving 37 columns. They run Field1Code through Field1Default, then Field2Code, and
            ' so on up to Field5Default.
            For f As Integer = 1 To 5
                Columns.Add("Field" & f & "Code", GetType(String))
                Columns.Add("Field" & f & "Numeric", GetType(Boolean))
                Columns.Add("Field" & f & "Width", GetType(Integer))
                Columns.Add("Field" & f & "Position", GetType(Integer))
                Columns.Add("Field" & f & "Caption", GetType(String))
                Columns.Add("Field" & f & "Default", GetType(String))
            Next
        End Sub

        ''' <summary>
        ''' Rows.Add maps the values by position to the columns in the order the constructor added
        ''' them, so callers must pass them in that order.
        ''' </summary>
        Public Function AddSessionHeaderRow(ByVal ParamArray values() As Object) As DataRow
            Return Rows.Add(values)
        End Function
    End Class

    ''' <summary>
    ''' One weighing. VisualTag, WeightText, Condition, Notes and Spare hold the header's five fields.
    ''' </summary>
    Public Class SessionRecordDataTable
        Inherits DataTable

        Public Sub New()
            MyBase.New("SessionRecord")
            Columns.Add("SessionName", GetType(String))
            Columns.Add("EID", GetType(String))
            Columns.Add("RecordNumber", GetType(Integer))
            Columns.Add("Weight", GetType(Double))
            Columns.Add("RecordDate", GetType(Date))
            Columns.Add("VisualTag", GetType(String))
            Columns.Add("WeightText", GetType(String))
            Columns.Add("Condition", GetType(String))
            Columns.Add("Notes", GetType(String))
            Columns.Add("Spare", GetType(String))
        End Sub

        ''' <summary>
        ''' Values map by position as well: SessionName, EID, RecordNumber, Weight, RecordDate, and
        ''' then the five field columns.
        ''' </summary>
        Public Function AddSessionRecordRow(ByVal ParamArray values() As Object) As DataRow
            Return Rows.Add(values)
        End Function
    End Class

End Class
