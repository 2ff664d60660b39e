namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    /// <summary>
    /// Identifies the stage at which a reselect clause is applied.
    /// </summary>
    public enum TypeOfReselectClause
    {
        ClauseUsedWhilstSelectingResult,
        ClauseUsedWhilstExpandingPickedItem,
        ClauseUsedWhilstParsing
    }

    public enum TypeOfPostProcessCondition
    {
        TableOperation,  // condition used for postprocess on tables 
        ExpandedRowOperation // condition used for postprocess on match/link rows.     
    }
}
