/// <summary>
/// Custom event message log categories
/// </summary>
internal enum dwEventLogCategories: short {
    /// <summary>
    /// Numbering starts at 1 because category 0 means no category in the event log.
    /// </summary>
    Service_Event = 1,
    Timer = 2
}
