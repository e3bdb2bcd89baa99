Option Strict Off
Option Explicit On

Partial Public Class Data
    Inherits Global.System.Data.DataSet
    
    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    Partial Public Class SiteSettingRow
        Inherits Global.System.Data.DataRow
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property NotifyEmail() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.NotifyEmailColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'NotifyEmail' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.NotifyEmailColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property IPAddress() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.IPAddressColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'IPAddress' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.IPAddressColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property WebDBServer() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.WebDBServerColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'WebDBServer' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.WebDBServerColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property WebDBDatabase() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.WebDBDatabaseColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'WebDBDatabase' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.WebDBDatabaseColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property WebDBUserID() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.WebDBUserIDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'WebDBUserID' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.WebDBUserIDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property WebDBPassword() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.WebDBPasswordColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'WebDBPassword' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.WebDBPasswordColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property WebSMTPServer() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.WebSMTPServerColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'WebSMTPServer' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.WebSMTPServerColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property WebSMTPUserID() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.WebSMTPUserIDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'WebSMTPUserID' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.WebSMTPUserIDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property WebSMTPPassword() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.WebSMTPPasswordColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'WebSMTPPassword' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.WebSMTPPasswordColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property WebSMTPPort() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.WebSMTPPortColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'WebSMTPPort' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.WebSMTPPortColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property WebSMTPAuthMethod() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.WebSMTPAuthMethodColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'WebSMTPAuthMethod' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.WebSMTPAuthMethodColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property WebSMTPSSL() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.WebSMTPSSLColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'WebSMTPSSL' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.WebSMTPSSLColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property WebFileRoot() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.WebFileRootColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'WebFileRoot' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.WebFileRootColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property WebTimeZoneIndex() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.WebTimeZoneIndexColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'WebTimeZoneIndex' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.WebTimeZoneIndexColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property WebDAFileIndex() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.WebDAFileIndexColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'WebDAFileIndex' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.WebDAFileIndexColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property WebPublicSiteAddress() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.WebPublicSiteAddressColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'WebPublicSiteAddress' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.WebPublicSiteAddressColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property WebInstallLocation() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.WebInstallLocationColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'WebInstallLocation' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.WebInstallLocationColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property WebHelpLocation() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.WebHelpLocationColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'WebHelpLocation' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.WebHelpLocationColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property WebDownLoadChunkSize() As Long
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.WebDownLoadChunkSizeColumn),Long)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'WebDownLoadChunkSize' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.WebDownLoadChunkSizeColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property ProcID() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.ProcIDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ProcID' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.ProcIDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property ForeColor() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.ForeColorColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ForeColor' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.ForeColorColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property BackColor() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.BackColorColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'BackColor' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.BackColorColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property CommonFilePath() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.CommonFilePathColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'CommonFilePath' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.CommonFilePathColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property WebFarm() As Boolean
            Get
                Return CType(Me(Me.tableSiteSetting.WebFarmColumn),Boolean)
            End Get
            Set
                Me(Me.tableSiteSetting.WebFarmColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property ImportRun() As Boolean
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.ImportRunColumn),Boolean)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ImportRun' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.ImportRunColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property DiaryEmailsRun() As Boolean
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.DiaryEmailsRunColumn),Boolean)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'DiaryEmailsRun' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.DiaryEmailsRunColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property LDAPServer() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.LDAPServerColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LDAPServer' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.LDAPServerColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property LDAPRootDN() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.LDAPRootDNColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LDAPRootDN' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.LDAPRootDNColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property LDAPTimeout() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.LDAPTimeoutColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LDAPTimeout' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.LDAPTimeoutColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property LDAPServerPort() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.LDAPServerPortColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LDAPServerPort' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.LDAPServerPortColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property LDAPUserID() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.LDAPUserIDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LDAPUserID' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.LDAPUserIDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property LDAPPassword() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.LDAPPasswordColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LDAPPassword' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.LDAPPasswordColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property LDAPUseAD() As Boolean
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.LDAPUseADColumn),Boolean)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LDAPUseAD' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.LDAPUseADColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property LDAPSearchAttr() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.LDAPSearchAttrColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LDAPSearchAttr' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.LDAPSearchAttrColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property LDAPUseSSL() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.LDAPUseSSLColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LDAPUseSSL' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.LDAPUseSSLColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property LDAPSSLMode() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.LDAPSSLModeColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LDAPSSLMode' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.LDAPSSLModeColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property LDAPVersion() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.LDAPVersionColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LDAPVersion' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.LDAPVersionColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property LDAPSearchScope() As String
            Get
                Try 
                    Return CType(Me(Me.tableSiteSetting.LDAPSearchScopeColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LDAPSearchScope' in table 'SiteSetting' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSiteSetting.LDAPSearchScopeColumn) = value
            End Set
        End Property
        
    End Class
    
End Class
