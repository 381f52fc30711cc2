/// <summary>
/// Event message log facilities
/// </summary>
internal enum dwEventLogFacilities : int {
    /// <summary>
    /// Facility codes sit in bits 16-27 of a message identifier; 0x0FFF0000 matches the FFF in the
    /// messages below.
    /// </summary>
    Application = 0x0FFF0000,
    Custom_Facility = 0x01010000
}
