/*
 * Metadata parameter in transfer form: its type is kept as a type-name string, and both reference
 * ids may be null.
 */
using System;

namespace Nexus.Core.Dto;

public class ExperimentMetaDataParameterDto
{
    public string ParameterName { get; set; }
    public object Value { get; set; }
    public string ParameterType { get; set; }
    public Guid? RefExperimentDataId { get; set; }
    public Guid? RefExperimentGroupId { get; set; }
}
