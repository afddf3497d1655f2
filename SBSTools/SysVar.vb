Namespace SBSTools
    ' Program globals, set by the host.
    Public Module SysVar
        ''' <summary>
        ''' Every ks000 command is created on this connection, so it must be set and opened before
        ''' the first query.
        ''' </summary>
        Public DBCon As IDbConnection
        Public G_Log As Integer = 0
        Public G_User As New CLA_User
        Public G_HostName As String = Environment.MachineName
        Public G_Comp As New CLA_Comp
        Public G_SepDate As String = "."
        Public G_SepTime As String = ":"
        Public Gs_LANG As String = "DE"
        ' Paths end with a separator when set.
        Public Gs_REPORTPATH As String = ""
        Public Gs_REPORTPATHCUST As String = ""
        Public Gs_REPORTDATAPATH As String = ""
        Public Const cPelnefenComp As String = "Pelnefen"
        Public GCLV As New CollectionVars("Vars")
        Public GCLV_Print As New CollectionVars("Print")
        Public GCLV_Msg As New CollectionVars("Msg")
        Public GCLV_Global As New CollectionVars("Global")
        ''' <summary>
        ''' Initializers run in declaration order, so the four collections already exist here; they
        ''' are keyed by their names Vars, Print, Msg and Global, and ParseVar reads all of them for
        ''' Msg texts.
        ''' </summary>
        Public GCL_Vars As Collection = AllVars()

        Private Function AllVars() As Collection
            AllVars = New Collection
            For Each c In {GCLV, GCLV_Print, GCLV_Msg, GCLV_Global}
                AllVars.Add(c, c.name)
            Next
        End Function
    End Module
End Namespace
