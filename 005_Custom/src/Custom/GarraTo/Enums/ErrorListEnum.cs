namespace Custom.GarraTo.Enums

{

    /// <summary>

    /// Error list is represented with this enum

    /// </summary>

    public enum ErrorListEnum

    {

        #region Public Members



        /// <summary>

        /// If operation was successful, this code will be returned

        /// </summary>

        OPERATION_OK = 0,



        #region Unsuccessful operations



        /// <summary>

        /// If port is already open, this code will be returned

        /// </summary>

        SERIAL_PORT_ALREADY_OPENED = 101,



        /// <summary>

        /// If ethernet port is already open, this code will be returned

        /// </summary>

        ETH_PORT_ALREADY_OPENED = 102,





        /// <summary>

        /// If usb port is already open, this code will be returned

        /// </summary>

        USB_PORT_ALREADY_OPENED = 103,





        /// <summary>

        /// If server was unable to send log message, this code will be returned

        /// </summary>

        UNABLE_TO_SEND_LOG_STRING = 104,



        /// <summary>

        /// If no answer from device, this code will be returned

        /// </summary>

        NO_ANSWER_FROM_DEVICE = 105,



        /// <summary>

        /// If port is not opened, this code will be returned

        /// </summary>

        PORT_NOT_OPENED = 106,



        /// <summary>

        /// If printer status is not OK, this code will be returned

        /// </summary>

        OPERATION_NOT_OK = 201,



        /// <summary>

        /// If device can't be plugged, this code will be returned

        /// </summary>

        DEVICE_NOT_PLUGGED = 202,



        /// <summary>

        /// If operation is timed out, this code will be returned

        /// </summary>

        TIMEOUT = 203,



        /// <summary>

        /// If wrong parameter is passed in a main class method, this code will be returned

        /// </summary>

        WRONG_PARAMETER_VALUE = 204,



        /// <summary>

        /// If client object or client status is null, this code will be returned

        /// </summary>

        OBJECT_NULL = 205,



        /// <summary>

        /// If channel has been closed, this code will be returned

        /// </summary>

        DEVICE_CLOSE = 206,

        /// <summary>
        /// Codes 1xx concern ports and links, 2xx concern the device and operations; callers
        /// compare these numbers, so existing values must not change.
        /// </summary>
        LOG_DISABLE = 207
        #endregion



        #endregion
    }
}
