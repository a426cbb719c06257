/*
 * Describes whether a preview's state is unknown, or the preview is unavailable, available or
 * impossible to create.
 */
using InSight.Project.Abstract;
using P1Infrastructure.Diagnostics;
using P1Infrastructure.Logging;
using System.Windows;

namespace InSight.Project
{
    enum PreviewState { Unknown, PreviewNotAvailable, PreviewAvailable, PreviewCannotBeCreated }
}
