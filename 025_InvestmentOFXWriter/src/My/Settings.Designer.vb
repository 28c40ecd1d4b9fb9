Namespace My
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

#Region "My.Settings Auto-Save Functionality"
        Private Shared addedHandler As Boolean
        Private Shared ReadOnly addedHandlerLockObject As New Object

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Private Shared Sub AutoSaveSettings(sender As Global.System.Object, e As Global.System.EventArgs)
            If My.Application.SaveMySettingsOnExit Then My.Settings.Save()
        End Sub
#End Region

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                If Not addedHandler Then
                    SyncLock addedHandlerLockObject
                        If Not addedHandler Then
                            AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                            addedHandler = True
                        End If
                    End SyncLock
                End If
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property fpMigrated() As Boolean
            Get
                Return CType(Me("fpMigrated"), Boolean)
            End Get
            Set
                Me("fpMigrated") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property rgKey() As Boolean
            Get
                Return CType(Me("rgKey"), Boolean)
            End Get
            Set
                Me("rgKey") = value
            End Set
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public ReadOnly Property qScripts() As String
            Get
                Return CType(Me("qScripts"), String)
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SerializedAcs() As String
            Get
                Return CType(Me("SerializedAcs"), String)
            End Get
            Set
                Me("SerializedAcs") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SerializedMap() As String
            Get
                Return CType(Me("SerializedMap"), String)
            End Get
            Set
                Me("SerializedMap") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SerializedStocks() As String
            Get
                Return CType(Me("SerializedStocks"), String)
            End Get
            Set
                Me("SerializedStocks") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SerializedPayLoad() As String
            Get
                Return CType(Me("SerializedPayLoad"), String)
            End Get
            Set
                Me("SerializedPayLoad") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property displayedSCs() As String
            Get
                Return CType(Me("displayedSCs"), String)
            End Get
            Set
                Me("displayedSCs") = value
            End Set
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("This program turns your broker's transaction files into OFX investment statements. Pick a script for your broker, check the grid, then write the file.

1. The Top Menu
Downloads - This invokes the Scripts' Dialog to enable you add, remove or update scripts.
Action Map - This invokes the Actions' Dialog to enable you to map actions in a file to the program's actions.
Security Details - this dialog enables you to change the values of securities and import new securities into the program.
The Help menu item to invoke this help message.

2. The Script Stack
Each button on the left is a script that reads one broker's file. Click it and choose the file; its transactions fill the grid.

3. The File Settings
Enter the Broker ID, the Account ID and the statement's Currency. They are remembered for each account.

4. The Save Menu
Write OFX saves the grid as an OFX file. Clear empties the grid.

5. The Transactions' Grid
The Trade and Settle dates - If your transaction file does not contain a settle date, then it is assumed to be the trade date. Trade Date is REQUIRED for all transactions.
Action - This represents the action of the transaction. <b>The program supports ALL Investment actions per OFX specification</b>. This is REQUIRED for all transactions. Select Not Applicable for transaction to omit.
Ticker - This is the short identification symbol of the security. Not all Investment actions require this value, e.g cash / banking transactions, however, all investment related cash transaction should have a value for ticker.
FITID - This is a unique identifier for each transaction. Most brokers do not include this value in their CSV or QIF downloads, and therefore, the program will automatically generate an ID for each transaction without one. This is REQUIRED for all transactions.
Units, Price, Fees and Total - These relate to the fundamentals of each transaction. The program currently expects to aggregate Fees with commissions. The Total column will flag for errors in computation by highlighting the respective cell in RED. Hovering over or selecting the cell will display the error. Please ensure you correct these errors before proceeding to write your file since it will result in a corrupt OFX or QIF file. For values that are within the margin of error but not exact, the program will highlight the Total in yellow. These are mostly rounding anomalies and you can proceed to write OFX files but should change the values to exact amount(s) for QIF files. The Total column is REQUIRED for all transactions.
The Memo - This is simply descriptive text, either supplied by the broker in the CSV file, or generated by the program. This is NOT required for any transaction.
Currency and FX rate columns - These will only be available if you load a file with multiple currencies. Please note that the rate defaults to 1 and that you have to enter the respective rate for each transaction, where these are not included in the file, for multiple currency files. Single currency files will not trigger this option, thus the values in these columns are NOT required.
Option column - Some transactions do require extra settings and this column provides an area to set those options. Where the value(s) need to be set, selecting the cell will trigger a description on the <i>Save Menu</i>. Where availed, this is a REQUIRED value.
Security and Funding Account - For most investment transactions (not all) these are the sub-accounts within the Investment accounts in your PFM. One is the default account where securities are kept and the other is where all funding is drawn from / to. These are REQUIRED for all investment related transactions.
The dtExpire - This relates solely to Options Securities and represents the Date of Expiration for the Option in the transaction.")>
        Public ReadOnly Property help_Main1() As String
            Get
                Return CType(Me("help_Main1"), String)
            End Get
        End Property
    End Class
End Namespace

Namespace My
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.Investment_OFX_Writer.My.MySettings
            Get
                Return Global.Investment_OFX_Writer.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
