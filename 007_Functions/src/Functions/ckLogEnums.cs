namespace Functions
{
    // Log levels of ckConfig.TrackLog (ckConfig.LogError = 1, LogWarn = 3, LogInfo = 5): a message is written
    // when its level is at or below the configured one, so higher numbers are more detailed.

    /// <summary>Level of a log line.</summary>
    public enum enmLogType { Err = 1, Warning = 3, Info = 5, Debug = 7 }

    /// <summary>Kind (state) of a log item; also passed as the level.</summary>
    public enum enmLogItemType { Err = 1, Warning = 3, Info = 5, Trace = 7 }

    /// <summary>Level of the scan-side page receiver's log lines.</summary>
    public enum EnumLoggingLevel { Error = 1, Warning = 3, Info = 5, Progress = 6 }
}
