// Stand-in for the ADO COM library (ADODB): the enumerations the project uses, with ADO's own names and values.
namespace ADODB
{
    /// <summary>
    /// Each enum here holds only some of ADO's members; ADO also defines others, such as
    /// adCmdStoredProc and adParamOutput.
    /// </summary>
    public enum CursorLocationEnum { adUseNone = 1, adUseServer = 2, adUseClient = 3 }

    public enum ExecuteOptionEnum { adOptionUnspecified = -1, adExecuteNoRecords = 128 }

    public enum CommandTypeEnum { adCmdUnspecified = -1, adCmdText = 1 }

    public enum IsolationLevelEnum
    {
        adXactUnspecified = -1, adXactReadUncommitted = 256, adXactReadCommitted = 4096,
        adXactRepeatableRead = 65536, adXactSerializable = 1048576
    }

    public enum ObjectStateEnum { adStateClosed = 0, adStateOpen = 1 }

    public enum ParameterDirectionEnum { adParamUnknown = 0, adParamInput = 1 }

    public enum DataTypeEnum
    {
        adEmpty = 0, adSmallInt = 2, adInteger = 3, adSingle = 4, adDouble = 5, adDate = 7, adBoolean = 11,
        adDecimal = 14, adTinyInt = 16, adBigInt = 20, adBinary = 128, adChar = 129, adWChar = 130,
        adNumeric = 131, adDBDate = 133, adDBTime = 134, adDBTimeStamp = 135, adVarChar = 200,
        adLongVarChar = 201, adVarWChar = 202, adLongVarWChar = 203, adVarBinary = 204, adLongVarBinary = 205
    }
}
