namespace SimpleCoverSheet.Designer.Services.DataService
{
    /// <summary>
    /// Kind of data source a connection string names. The number is stored in the connection
    /// string under the <c>CNType</c> key.
    /// </summary>
    public enum ESCSDSNType
    {
        scsSystemDSN = 0,
        scsFileDSN = 1,
        scsAccessFileDSN = 2,
        scsCustom = 3
    }
}
