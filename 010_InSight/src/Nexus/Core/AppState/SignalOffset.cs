/*
 * Links a signal id to a time offset, with a flag marking the offset as negative.
 */
using System;

namespace Nexus.Core.AppState;

public class SignalOffset
{
    public Guid SignalId { get; set; }
    public bool NegativeOffset { get; set; }
    public TimeSpan Offset { get; set; }
}
