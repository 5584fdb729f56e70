Namespace Global.Utilities

    ''' <summary>
    ''' What DeviceStatus reads from the status bytes and GetLastError from an error code.
    ''' </summary>
    Public Enum FDStatusCodes
        ''' <summary>
        ''' Only SUCCESS has an explicit value, and each later member is one more than the member
        ''' above it, so SYNTAX_ERROR is 1 and WRONG_PASSWORD, the last, is 57. Inserting, removing
        ''' or reordering a member renumbers every member after it.
        ''' </summary>
        SUCCESS = 0
        SYNTAX_ERROR
        INVALID_COMMAND
        DATE_TIME_NOT_SET
        NO_EXTERNAL_DISPLAY
        PRINTING_MECHANISM_ERROR
        GENERAL_ERROR_0
        OFL_SUM_FIELDS
        PROHIBITED_COMMAND_IN_CURRENT_MODE
        RESET_MEMORY
        ERROR_IN_CUTTER
        ''' <summary>
        ''' WRONG_PASSWORD_1 (11), INCORRECT_PASSWORD (46) and WRONG_PASSWORD (57) are separate
        ''' values, and a number converts only to the member at its position.
        ''' </summary>
        WRONG_PASSWORD_1
        NO_PAPER
        NOT_ENOUGH_PAPER
        NO_PAPER_CONTROL_TAPE
        FISCAL_RECEIPT_OPENED
        INSUFFICIENT_PAPER_IN_EJT
        NON_FISCAL_RECEIPT_OPENED
        PRINT_DOCUMENT_ALLOWED
        RECORD_ERROR_IN_FM
        INVALID_RECORD_IN_FM
        ROOM_FOR_LESS_THAN_50_RECORDS_IN_FM
        FM_FULL
        GENERAL_ERROR_4
        FM_OFL
        FD_IN_USE
        TAX_RATE_PROGRAMMED
        MRC_PROGRAMMED
        FM_READY
        OVERFLOW
        OFL_RECEIPT
        OFL_NUM_PAYM
        BEGIN_PAYMENT
        OPER_FORBIDDEN
        SALE_VAT_GROUP_FORBIDDEN
        TOO_MANY_SIGN
        SIGN_NOT_FIRST
        INCORRECT_KEY
        INCORRECT_VALUE
        FORBIDDEN_OPER
        FORBIDDEN_VOID
        WRONG_OPERATION
        WRONG_OPERATION_PAYMENT
        NO_STOCK
        NO_NAME
        FULL_FM
        INCORRECT_PASSWORD
        WRONG_FISCAL_REPORT_RANGE
        OFL_DAILY_REP
        OVERFLOW_24
        OFL_OPER_REP
        OFL_PLU_REP
        OVERFLOW_EJT
        NEED_DAILY_REP
        NEED_OPER_REP
        NEED_PLU_REP
        CHANGE_FORBIDDEN
        WRONG_PASSWORD
    End Enum

End Namespace
