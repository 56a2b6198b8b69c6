Module modDEF
    Public Const TRXCLASS_BUY = "BUY" 'buy-in register transaction
    Public Const TRXSTATUS_OPEN = "ACTIVE" 'unposted saved transaction
    Public Const TRXCREATOR_STORE = "STORE" 'has the register and station where created
    Public Const TRXLOCATION_REGISTER = "REGISTER"
    Public Const TRXENTITY_CUSTOMER = "CUSTOMER"
    Public Const TRXENTITY_XREF_CUSTOMER_CODE = "CODE"
    Public Const TRXATTACH_HEADER = "HEADER" 'attached to the entire header
    Public Const TRXAUDIT_HEADER_SAVED = "SAVED" 'audit event operator saved trx
    Public Const TRXVOID_WHILE_ACTIVE = "VOIDSAVED" 'audit event operator save void trx
    Public Const TRXAUDIT_HEADER_VOIDED = "VOIDED" 'posting void of a transaction
    Public Const SYSPARAM_BUILD = "\SYSTEM\UPDATES\INSTALLED\REPORTED\USETVER\BUILD"
    Public Const SYSPARM_UPDATES_STARTUP_STATE = "\SYSTEM\UPDATES\STARTUP\STATE"
    Public Const SYSPARM_MAINT = "\STATIC\SYSRULES\MAINTENANCE"
    Public Const SYSPARM_BUY_TRX_COUNTER = "\SYSTEM\COUNTERS\TRANSACTION"
    Public Const SYSPARAM_DATA_PATH = "\SYSTEM\PATHS\DATA"
End Module
