Option Strict On
Option Explicit On


Namespace My
    
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.4.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
        
#Region "Konfigurations Klasse automatische Speicherung von My.Settings"
#If _MyType = "WindowsForms" Then
    Private Shared addedHandler As Boolean

    Private Shared addedHandlerLockObject As New Object

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
        If My.Application.SaveMySettingsOnExit Then
            My.Settings.Save()
        End If
    End Sub
#End If
#End Region
        
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                
#If _MyType = "WindowsForms" Then
               If Not addedHandler Then
                    SyncLock addedHandlerLockObject
                        If Not addedHandler Then
                            AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                            addedHandler = True
                        End If
                    End SyncLock
                End If
#End If
                Return defaultInstance
            End Get
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("{""BTC"":""Bitcoin"",""ETH"":""Ethereum"",""BNB"":""Binance Coin"",""XRP"":""Ripple"","& _ 
            """USDT"":""Tether"",""ADA"":""Cardano"",""DOGE"":""Dogecoin"",""DOT"":""Polkadot"",""UNI"":""Uniswap""," & _ 
            """LTC"":""Litecoin"",""BCH"":""Bitcoin Cash"",""LINK"":""Chainlink"",""USDC"":""USD Coin"",""VET"":""VeC" & _ 
            "hain"",""XLM"":""Stellar"",""SOL"":""Solana"",""THETA"":""THETA"",""FIL"":""Filecoin"",""TRX"":""TRON"",""WBTC""" & _ 
            ":""Wrapped Bitcoin"",""XMR"":""Monero"",""BUSD"":""Binance USD"",""NEO"":""Neo"",""LUNA"":""Terra"",""" & _ 
            "CAKE"":""PancakeSwap"",""EOS"":""EOS"",""KLAY"":""Klaytn"",""MIOTA"":""IOTA"",""BSV"":""Bitcoin SV"",""A" & _ 
            "AVE"":""Aave"",""FTT"":""FTX Token"",""CRO"":""Crypto.com Coin"",""ATOM"":""Cosmos"",""BTT"":""BitTorrent"",""" & _ 
            "MATIC"":""Polygon"",""XTZ"":""Tezos"",""MKR"":""Maker"",""HT"":""Huobi Token"",""ETC"":""Ethereum Classic"",""AL" & _ 
            "GO"":""Algorand"",""AVAX"":""Avalanche"",""DAI"":""Dai"",""RUNE"":""THORChain"",""COMP"":""Compound"",""KSM""" & _ 
            ":""Kusama"",""DASH"":""Dash"",""CHZ"":""Chiliz"",""EGLD"":""Elrond"",""XEM"":""NEM"",""BTCB"":""Bitcoin B" & _ 
            "EP2"",""ZEC"":""Zcash"",""HOT"":""Holo"",""DCR"":""Decred"",""STX"":""Stacks"",""LEO"":""UNUS SED LEO"",""HBAR" & _ 
            """:""Hedera Hashgraph"",""WAVES"":""Waves"",""ENJ"":""Enjin Coin"",""MANA"":""Decentraland"",""ZIL"":""Zi" & _ 
            "lliqa"",""NEXO"":""Nexo"",""SNX"":""Synthetix"",""UST"":""TerraUSD"",""NEAR"":""NEAR Protocol"",""GRT"":""The" & _ 
            " Graph"",""FTM"":""Fantom"",""DGB"":""DigiByte"",""SC"":""Siacoin"",""BAT"":""Basic Attention Token"",""SUSH" & _ 
            "I"":""SushiSwap"",""TFUEL"":""Theta Fuel"",""YFI"":""yearn.finance"",""BTG"":""Bitcoin Gold"",""ICX"":""ICON" & _ 
            """,""UMA"":""UMA"",""RVN"":""Ravencoin"",""QTUM"":""Qtum"",""ONT"":""Ontology"",""CEL"":""Celsius"",""HNT"":""" & _ 
            "Helium"",""ZRX"":""0x"",""ZEN"":""Horizen"",""ONE"":""Harmony"",""CHSB"":""SwissBorg"",""OKB"":""OKB"",""BNT" & _ 
            """:""Bancor"",""RSR"":""Reserve Rights"",""ANKR"":""Ankr"",""KCS"":""KuCoin Token"",""NANO"":""Nano"",""CELO" & _ 
            """:""Celo"",""REV"":""Revain"",""OMG"":""OMG Network"",""DENT"":""Dent"",""XVS"":""Venus"",""FLOW"":""Flow""," & _ 
            """IOST"":""IOST"",""AR"":""Arweave"",""VGX"":""Voyager Token"",""REN"":""Ren"",""PAX"":""Paxos Standard"",""1" & _ 
            "INCH"":""1inch"",""CRV"":""Curve DAO Token"",""CFX"":""Conflux Network"",""WRX"":""WazirX"",""XVG"":""Verg" & _ 
            "e"",""LPT"":""Livepeer"",""IOTX"":""IoTeX"",""HUSD"":""HUSD"",""RENBTC"":""renBTC"",""LRC"":""Loopring"",""LSK" & _ 
            """:""Lisk"",""BTCST"":""Bitcoin Standard Hashrate Token"",""BTMX"":""BTMX"",""KNC"":""Kyber Network Crys" & _ 
            "tal Legacy"",""MDX"":""Mdex"",""SNT"":""Status"",""VTHO"":""VeThor Token"",""CKB"":""Nervos Network"",""PRO" & _ 
            "M"":""Prometeus"",""OCEAN"":""Ocean Protocol"",""STORJ"":""Storj"",""INJ"":""Injective Protocol"",""OGN""" & _ 
            ":""Origin Protocol"",""QNT"":""Quant"",""REEF"":""Reef"",""ZKS"":""ZKSwap"",""MCO"":""MCO"",""EWT"":""Energ" & _ 
            "y Web Token"",""ABBC"":""ABBC Coin"",""SRM"":""Serum"",""SKL"":""SKALE Network"",""ALPHA"":""Alpha Finan" & _ 
            "ce Lab"",""GLM"":""Golem"",""FET"":""Fetch.ai"",""BCD"":""Bitcoin Diamond"",""SXP"":""Swipe"",""BAL"":""Bala" & _ 
            "ncer"",""DODO"":""DODO"",""WIN"":""WINkLink"",""STMX"":""StormX"",""REP"":""Augur"",""WAXP"":""WAX"",""SAND""" & _ 
            ":""The Sandbox"",""MAID"":""MaidSafeCoin"",""ANT"":""Aragon"",""TEL"":""Telcoin"",""ARDR"":""Ardor"",""NKN" & _ 
            """:""NKN"",""SNM"":""SONM"",""AGI"":""SingularityNET"",""KIN"":""Kin"",""WOO"":""Wootrade"",""BTS"":""BitSha" & _ 
            "res"",""MED"":""MediBloc"",""CELR"":""Celer Network"",""BAND"":""Band Protocol"",""KMD"":""Komodo"",""FUN""" & _ 
            ":""FUNToken"",""NMR"":""Numeraire"",""CVC"":""Civic"",""USDN"":""Neutrino USD"",""NU"":""NuCypher"",""GNO""" & _ 
            ":""Gnosis"",""SYS"":""Syscoin"",""STEEM"":""Steem"",""SWAP"":""TrustSwap"",""TUSD"":""TrueUSD"",""GT"":""Gate" & _ 
            "Token"",""KAVA"":""Kava.io"",""ORBS"":""Orbs"",""STRAX"":""Stratis"",""WAN"":""Wanchain"",""XHV"":""Haven P" & _ 
            "rotocol"",""BADGER"":""Badger DAO"",""VLX"":""Velas"",""JST"":""JUST"",""UBT"":""Unibright"",""UQC"":""Uquid " & _ 
            "Coin"",""PPT"":""Populous"",""BTM"":""Bytom"",""NOIA"":""Syntropy"",""COTI"":""COTI"",""ARK"":""Ark"",""ONG""" & _ 
            ":""Ontology Gas"",""MTL"":""Metal"",""AVA"":""Travala.com"",""HIVE"":""Hive"",""CVT"":""CyberVein"",""RLC"":" & _ 
            """iExec RLC"",""ELF"":""aelf"",""OXT"":""Orchid"",""META"":""Metadium"",""HNS"":""Handshake"",""AMPL"":""Amp" & _ 
            "leforth"",""ROSE"":""Oasis Network"",""BORA"":""BORA"",""RIF"":""RSK Infrastructure Framework"",""POLY""" & _ 
            ":""Polymath"",""ALICE"":""MyNeighborAlice""}")>  _
        Public Property assets() As String
            Get
                Return CType(Me("assets"),String)
            End Get
            Set
                Me("assets") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.CryptoCom.My.MySettings
            Get
                Return Global.CryptoCom.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
