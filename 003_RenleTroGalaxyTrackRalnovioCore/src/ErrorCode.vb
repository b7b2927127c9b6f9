''' <summary>
''' The Core service's reply codes (CoreMessage.ErrCode). ERROR_SENTINEL is the code for a tag the Core does not know.
''' </summary>
Public Enum ErrorCode
    None
    OK
    CONNECTING
    TX_ERROR
    AUTHENTICATION_FAILURE
    UNAUTHORIZED
    EXPIRED
    NOT_SUBSCRIBED
    PAYMENT_DECLINED
    ORDER_VERIFY_FAILURE
    ORDER_FULFILL_FAILURE
    ERROR_SENTINEL
End Enum
