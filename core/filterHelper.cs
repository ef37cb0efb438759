using System;

/// <summary>A value the user gave to one property of a search (the list's filter form).</summary>
[Serializable]
public class filterHelper
{
    public string PropertyName { get; set; }
    public string Value { get; set; }
}
