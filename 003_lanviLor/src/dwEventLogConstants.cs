/// <summary>
/// Holds two string constants naming an event source and its log.
/// </summary>
public class dwEventLogConstants {
    public const string EVENTAPPNAME = "Beeper";
    public const string EVENTLOGFILE = "Application";
}
