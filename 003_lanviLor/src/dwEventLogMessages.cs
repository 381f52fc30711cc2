/// <summary>
/// Custom event messages: these would normally be the messages written
/// to the custom event message file, compiled and linked with the
/// resource file.
/// </summary>
internal enum dwEventLogMessages : uint {
    /// <summary>
    /// High two bits 01 mark informational severity; bits 16-27 carry facility 0xFFF, the low word
    /// the message number.
    /// </summary>
    The_Ralnorix_Beeper_Service_was_started_ = 0x4FFF0001,
    The_Ralnorix_Beeper_Service_was_stopped_ = 0x4FFF0002,
    The_Ralnorix_Beeper_Service_was_paused_ = 0x4FFF0003,
    The_Ralnorix_Beeper_Service_was_continued_ = 0x4FFF0004,
    The_Ralnorix_Beeper_Service_timer_event_was_triggered__timer_is__1_ = 0x4FFF0005,
    /// <summary>
    /// Top bits 10 give warning severity, and facility 0x101 equals Custom_Facility.
    /// </summary>
    The_Ralnorix_Beeper_Service_was_started__Note_that_this_uses_a_custom_Facility_code_ = 0x81010006
}
