/*
 * Starts Excel once through COM, wraps it in the provider and sets it as
 * ExcelProviders.Application. Later calls reuse that same instance.
 */
using System;
using Microsoft.VisualBasic;

namespace Fenmetia.Insight.Configuration.Tests
{
    /// <summary>The Excel the add-in runs in: the provider over CreateObject("Excel.Application").</summary>
    internal static class ExcelFixture
    {
        private static Fenmetia.Insight.ExcelDnaCOMProvider.Application _application;

        public static void Start()
        {
            if (_application == null)
            {
                _application = new Fenmetia.Insight.ExcelDnaCOMProvider.Application(Interaction.CreateObject("Excel.Application"), true);
            }
            // This assignment runs on every call, not only on the first.
            ExcelProviders.Application = _application;
        }
    }
}
