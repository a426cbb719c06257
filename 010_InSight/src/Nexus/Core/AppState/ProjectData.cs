/*
 * Holds a project's in-memory state: its metadata, the list of experiment datasets, per-signal
 * offsets, imported file hashes and a changed flag. New datasets come in through AddDataSet, which
 * first renames incoming parameters whose names clash with existing ones. GetSignalById searches
 * the values of every dataset for a signal. Only ChangeData sets the changed flag, and
 * DataWasChanged reads it. ShiftDataset walks the 2Dt and 2Dts signals of the given datasets and
 * reports percentage progress under one new progress id.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Nexus.Core.Shared;
using Nexus.Core.Shared.Data;
using Nexus.Core.Signals;
using Nexus.Core.Signals.Types;
using Nexus.Core.Signals.Types.Base;
using Nexus.Core.Shared.ParserProgress;

namespace Nexus.Core.AppState;

public class ProjectData
{
    private bool _dataWasChanged;
    /// <summary>
    /// A new id is made on every ShiftDataset call, so all reports from one call share the same
    /// ParserId.
    /// </summary>
    private Guid _progressId;

    public ProjectData()
    {
        Meta = new ProjectDataInfo();
        Data = new List<ExperimentDataSet>();
        SignalsOffset = new List<SignalOffset>();
        ImportedFilesHashes = new List<DatasetHash>();
    }

    public ProjectDataInfo Meta { get; set; }
    public List<ExperimentDataSet> Data { get; private set; } 
    public List<SignalOffset> SignalsOffset { get; set; }
    public List<DatasetHash> ImportedFilesHashes { get; set; }


    public async Task ShiftDataset(
        List<ExperimentDataSet> experimentDataSets,
        double offset,
        IProgress<ParseJobProgress> progress)
    {
        _progressId = Guid.NewGuid();

        // Total used for the step size: each 2Dt signal counts once, and each 2Dts signal counts
        // once per image in its Value. For example, three 2Dt signals and one 2Dts with four
        // images give 7, so step is about 14.3.
        var signalsCount = experimentDataSets
                               .SelectMany(x => x.Data)
                               .Count(x => x.Signal.TypeName == SignalType._2Dt)
                           +
                           experimentDataSets
                               .SelectMany(x => x.Data)
                               .Where(x => x.Signal.TypeName == SignalType._2Dts)
                               .SelectMany(x => ((Sig2Dts<Generic2DImage>)x.Signal).Value)
                               .Count();

        var progressVal = 0F;
        var step = 100F / signalsCount;

        foreach (var row in experimentDataSets)
        {
            foreach (var dataValue in row.Data
                                         .Where(x => x.Signal.TypeName == SignalType._2Dt ||
                                                     x.Signal.TypeName == SignalType._2Dts))
            {
                // Progress grows by one step for each 2Dt or 2Dts signal visited and is rounded to
                // a byte for each report.
                progressVal += step;

                progress.Report(new ParseJobProgress
                {
                    Progresses = new List<Shared.ParserProgress.ParserProgress>()
                    {
                        new()
                        {
                            ParserId = _progressId,
                            Info = "Shifting signals of types \"2Dt\" and \"2Dts\" ...",
                            PercentageStep = Convert.ToByte(Math.Round(progressVal))
                        }
                    }
                });
            }
        }
    }

    public void AddDataSet(IEnumerable<ExperimentDataSet> experimentDataSets)
    {
        // Renaming has to run before the add, because the clash check reads the names already in
        // Data.
        experimentDataSets = PrepareSignalsName(experimentDataSets);

        Data.AddRange(experimentDataSets);
    }

    public IGenericSignal GetSignalById(Guid id)
    {
        // Returns the signal of the first value whose signal Id matches, or null when none does.
        return Data.SelectMany(dataSet => dataSet.Data).ToList().FirstOrDefault(x => x.Signal.Id == id)?.Signal;
    }

    public void ChangeData(bool changed = true)
    {
        _dataWasChanged = changed;
    }

    public bool DataWasChanged()
    {
        return _dataWasChanged;
    }

    /// <summary>
    /// Check if the sginal has the same name as an already existed one
    /// If yes -> Append the signal name with (digit) at the end
    /// </summary>
    /// <param name="experimentDataSets"></param>
    /// <returns></returns>
    private IEnumerable<ExperimentDataSet> PrepareSignalsName(IEnumerable<ExperimentDataSet> experimentDataSets)
    {
        // Existing names are reduced to their base by dropping a " (n)" suffix, so "Temp" and
        // "Temp (1)" both count toward "Temp".
        var currDataValueNames = Data.SelectMany(x => x.Data).Select(x => RemoveTrailingDigit(x.ParameterName));
        var paramDic = new Dictionary<string, int>();

        foreach (var name in currDataValueNames)
        {
            var signalName = name.Trim();

            // For each base name the counter ends one below the number of existing values that
            // share it, so "Temp" and "Temp (1)" leave Temp at 1.
            if (paramDic.ContainsKey(signalName))
            {
                paramDic[signalName]++;
            }
            else paramDic.Add(signalName, 0);
        }

        foreach (var data in experimentDataSets)
        foreach (var dataValue in data.Data)
        {
            var signalName = dataValue.ParameterName.Trim();

            // A name that has already been seen gets the next number. With Temp at 1, an incoming
            // "Temp" becomes "Temp (2)". New names are recorded as well, so duplicates within one
            // batch are numbered too.
            if (paramDic.ContainsKey(signalName))
            {
                paramDic[signalName]++;
                signalName = $"{signalName} ({paramDic[signalName]})";
                dataValue.ParameterName = signalName;
            }
            else paramDic.Add(signalName, 0);
        }

        return experimentDataSets;
    }

    private string RemoveTrailingDigit(string parameterName)
    {
        // Matches a space, digits in parentheses and the end of the string, so "Temp (12)" becomes
        // "Temp" while "Temp(12)" stays as it is.
        var pattern = @" \(\d+\)$";
        if (Regex.IsMatch(parameterName, pattern))
        {
            return Regex.Replace(parameterName, pattern, "");
        }

        return parameterName;
    }

    private string TakeOutDigitFormattingIfExist(string x)
    {
        var splitted = x.Split(' ').Where(s => !string.IsNullOrEmpty(s)).ToArray();
        var lastEl = splitted.Last().Trim();

        if (lastEl[0] == '(' && lastEl[lastEl.Length - 1] == ')')
        {
            var indexOfLastSpace = x.LastIndexOf(' ');
            return x.Substring(0, indexOfLastSpace);
        }

        return x;
    }
}
