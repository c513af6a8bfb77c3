''' <summary>The condition types of a task (TaskCondition.Type).</summary>
Public Enum TaskConditionTypes
    Trigger_Event = 1
End Enum
