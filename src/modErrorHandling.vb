''' <summary>
''' Converts driver status codes into exceptions: HandleError returns quietly on MICR_ST_OK and for
''' any other status throws an ExcellaException carrying both a readable message and the original
''' code. GetErrorFriendlyDescription supplies that message from a fixed table of statuses and falls
''' back to text with the code's number for values not listed. ExcellaException keeps the code in
''' Status, which is the only reliable way to tell statuses apart, since a few messages repeat. The
''' Get functions in the device module raise the same exception type directly with MICR_ST_BAD_DATA,
''' so callers see one exception type for driver failures and unmappable enum values.
''' </summary>
Friend Module modErrorHandling

  ''' <summary>
  ''' Called right after every driver call; since it throws on any status other than MICR_ST_OK, the
  ''' code after a HandleError call only runs on success. Statuses that a caller wants to treat as
  ''' normal, such as MICR_ST_DEVICE_NOT_FOUND in DeviceEnumDevices, must be checked before calling
  ''' it.
  ''' </summary>
  Friend Sub HandleError(ByVal msStatus As MICR_STATUS)

    If msStatus <> MICR_STATUS.MICR_ST_OK Then
      Throw New ExcellaException(GetErrorFriendlyDescription(msStatus), msStatus)
    End If

  End Sub

  ''' <summary>
  ''' Pure lookup with no side effects. The MICR_ST_OK case is never reached from HandleError, which
  ''' only calls this for other codes.
  ''' </summary>
  Private Function GetErrorFriendlyDescription(ByVal msStatus As MICR_STATUS) As String

    Select Case msStatus
      Case MICR_STATUS.MICR_ST_OK                       : Return "No error."
      Case MICR_STATUS.MICR_ST_UNKNOWN_ERROR            : Return "An unknown error has occurred."
      Case MICR_STATUS.MICR_ST_BAD_PARAMETER            : Return "A bad parameter was passed to the driver."
      Case MICR_STATUS.MICR_ST_PENDING                  : Return "Operation pending."
      Case MICR_STATUS.MICR_ST_FAILED                   : Return "Operation failed."
      Case MICR_STATUS.MICR_ST_OVERFLOW                 : Return "Overflow."
      Case MICR_STATUS.MICR_ST_DEVICE_NOT_FOUND         : Return "Device not found."
      Case MICR_STATUS.MICR_ST_ACCESS_DENIED            : Return "Access denied."
      Case MICR_STATUS.MICR_ST_DEVICE_NOT_RESPONDING    : Return "Device not responding."
      Case MICR_STATUS.MICR_ST_DEVICE_NOT_READY         : Return "Device not ready."
      Case MICR_STATUS.MICR_ST_HOPPER_EMPTY             : Return "Hopper empty."
      Case MICR_STATUS.MICR_ST_FILE_COPY_ERROR          : Return "File copy error."
      Case MICR_STATUS.MICR_ST_DEVICE_PROCESS_ERROR     : Return "Device process error."
      Case MICR_STATUS.MICR_ST_IMAGE_NOT_SPECIFIED      : Return "Image not specified."
      Case MICR_STATUS.MICR_ST_IMAGE_NOT_FOUND          : Return "Image not found."
      Case MICR_STATUS.MICR_ST_NO_CHECKS_PRESENT        : Return "No checks present."
      Case MICR_STATUS.MICR_ST_NOT_ENOUGH_MEMORY        : Return "Out of memory."
      Case MICR_STATUS.MICR_ST_KEY_NOT_FOUND            : Return "Key not found."
      Case MICR_STATUS.MICR_ST_SECTION_NOT_FOUND        : Return "Section not found."
      Case MICR_STATUS.MICR_ST_INVALID_SECTION          : Return "Invalid section."
      Case MICR_STATUS.MICR_ST_INVALID_DATA             : Return "Invalid data."
      Case MICR_STATUS.MICR_ST_FUNCTION_NOT_SUPPORTED   : Return "Function not supported."
      Case MICR_STATUS.MICR_ST_MEMORY_ALLOCATION_PROBLEM : Return "Memory allocation problem."
      Case MICR_STATUS.MICR_ST_REQUEST_TIMEDOUT         : Return "request timeout."
      Case MICR_STATUS.MICR_ST_QUERY_DATA_LENGTH_ERROR  : Return "Data length error."
      Case MICR_STATUS.MICR_ST_DEVICE_CONNECTION_ERROR  : Return "Device connection error."
      Case MICR_STATUS.MICR_ST_DEVICE_NOT_OPEN          : Return "Device not open."
      Case MICR_STATUS.MICR_ST_ERR_GET_DOM_POINTER      : Return "Error getting DOM pointer."
      Case MICR_STATUS.MICR_ST_ERR_LOAD_XML             : Return "Error loading XML."
      Case MICR_STATUS.MICR_ST_KEY_NUMBER_NOT_FOUND     : Return "Key index not found."
      Case MICR_STATUS.MICR_ST_ERR_INTERNET_CONNECT     : Return "Internet connection error."
      Case MICR_STATUS.MICR_ST_ERR_HTTP_OPEN_REQUEST    : Return "Error opening HTTP connection."
      Case MICR_STATUS.MICR_ST_ERR_HTTP_SEND_REQUEST    : Return "Error sending HTTP request."
      Case MICR_STATUS.MICR_ST_ERR_CREATE_EVENT         : Return "Event creation error."
      Case MICR_STATUS.MICR_ST_ERR_DOM_CREATE_NODE      : Return "Error creating DOM node."
      Case MICR_STATUS.MICR_ST_ERR_DOM_QUERY_INTERFACE  : Return "Error querying DOM interface."
      Case MICR_STATUS.MICR_ST_ERR_DOM_ADD_KEY          : Return "Error adding DOM key."
      Case MICR_STATUS.MICR_ST_ERR_DOM_APPEND_CHILD     : Return "Error appending DOM child."
      Case MICR_STATUS.MICR_ST_ERR_DOM_GET_DOCUMENT_ELEMENT : Return "Error getting document element."
      Case MICR_STATUS.MICR_ST_ERR_DOM_GET_XML          : Return "Error getting XML DOM."
      Case MICR_STATUS.MICR_ST_ERR_DOM_GET_ITEM         : Return "Error getting DOM item."
      Case MICR_STATUS.MICR_ST_ERR_DOM_GET_CHILD_NODES  : Return "Error getting DOM child nodes."
      Case MICR_STATUS.MICR_ST_ERR_DOM_GET_BASE_NAME    : Return "Error getting DOM base name."
      Case MICR_STATUS.MICR_ST_ERR_DOM_GET_LENGTH       : Return "Error getting DOM length."
      Case MICR_STATUS.MICR_ST_ERR_DOM_GET_ELEMENT_BY_TAG_NAME : Return "Error getting DOM element by tag name."
      Case MICR_STATUS.MICR_ST_ERR_DOM_GET_TEXT         : Return "Error getting DOM text."
      Case MICR_STATUS.MICR_ST_ERR_DOM_PUT_TEXT         : Return "Error putting DOM text."
      Case MICR_STATUS.MICR_ST_ERR_HTTP_QUERY_INFO      : Return "Error querying HTTP info."
      Case MICR_STATUS.MICR_ST_INSUFFICIENT_DATA        : Return "Insufficient data."
      Case MICR_STATUS.MICR_ST_BAD_HTTP_CONNECTION      : Return "Bad HTTP connection."
      Case MICR_STATUS.MICR_ST_CONTENT_ZERO_LENGTH      : Return "HTTP content length zero."
      Case MICR_STATUS.MICR_ST_BAD_DEVICE_NAME          : Return "Bad device name."
      Case MICR_STATUS.MICR_ST_BAD_DATA                 : Return "Bad data."
      Case MICR_STATUS.MICR_ST_BAD_SECTION_NAME         : Return "Bad section name."
      Case MICR_STATUS.MICR_ST_BAD_KEY_NAME             : Return "Bad key name."
      Case MICR_STATUS.MICR_ST_BAD_VALUE_BUFFER         : Return "Bad value buffer."
      Case MICR_STATUS.MICR_ST_BAD_BUFFER_LENGTH        : Return "Bad buffer length."
      Case MICR_STATUS.MICR_ST_BAD_QUERY_PARM           : Return "Bad query parameter."
      Case MICR_STATUS.MICR_ST_BAD_IMAGE_NAME           : Return "Bad image name."
      Case MICR_STATUS.MICR_ST_BAD_BUFFER               : Return "Bad buffer."
      Case MICR_STATUS.MICR_ST_BAD_BUFFER_SIZE          : Return "Bad buffer size."
      Case MICR_STATUS.MICR_ST_CONNECT_REQUEST_TIMEDOUT : Return "Connection request timed out."
      Case MICR_STATUS.MICR_ST_INSUFFICIENT_DISKSPACE   : Return "Out of disk space."
      Case MICR_STATUS.MICR_ST_MSXML_NOT_FOUND          : Return "MSXML library not found."
      Case MICR_STATUS.MICR_ST_QUERY_CONTENT_ERROR      : Return "Query content error."
      ' This message text is identical to the one for MICR_ST_ERR_INTERNET_CONNECT, so only
      ' the status code distinguishes the two.
      Case MICR_STATUS.MICR_ST_ERR_INTERNET_CONNECTION   : Return "Internet connection error."
      Case MICR_STATUS.MICR_ST_BAD_DEVICE_IP_OR_DOMAIN_NAME : Return "Bad device IP or domain name."
      ' Keeps statuses without a case from losing their identity: the message carries the code's
      ' value and the exception's Status still holds it.
      Case Else                                         : Return "Unknown error code (" & msStatus & ")"
    End Select

  End Function

End Module

''' <summary>
''' Raised for every status other than MICR_ST_OK and for an enum value that has no device
''' keyword. Status holds the code, so callers can branch on it instead of the message text.
''' </summary>
Public Class ExcellaException
  Inherits Exception

  ''' <summary>
  ''' Set once in the constructor and read-only afterwards, so the code raised is the code a catch
  ''' block sees.
  ''' </summary>
  Public ReadOnly Property Status As MICR_STATUS

  ''' <summary>
  ''' Friend, so only code in this assembly can create the exception; other code can catch it and
  ''' read Status but cannot raise one.
  ''' </summary>
  Friend Sub New(ByVal strMessage As String, ByVal msStatus As MICR_STATUS)
    MyBase.New(strMessage)
    Me.Status = msStatus
  End Sub

End Class
