/*
 * Extension methods that convert metadata parameters to and from their DTO form. Every field is
 * copied unchanged except the type, which is carried as its full-name string.
 */
using System;
using Nexus.Core.Data;
using Nexus.Core.Dto;

namespace Nexus.Core;

public static class Mapper
{
    #region ExperimentMetaDataParameter

    public static ExperimentMetaDataParameterDto ToJson(this ExperimentMetaDataParameter source)
    {
        return new ExperimentMetaDataParameterDto
        {
            ParameterName = source.ParameterName,
            ParameterType = source.ParameterType.FullName,
            RefExperimentDataId = source.RefExperimentDataId,
            RefExperimentGroupId = source.RefExperimentGroupId,
            Value = source.Value
        };
    }

    public static ExperimentMetaDataParameter FromJson(this ExperimentMetaDataParameterDto source)
    {
        return new ExperimentMetaDataParameter
        {
            ParameterName = source.ParameterName,
            ParameterType = Type.GetType(source.ParameterType!),
            RefExperimentDataId = source.RefExperimentDataId,
            RefExperimentGroupId = source.RefExperimentGroupId,
            Value = source.Value
        };
    }

    #endregion
}
