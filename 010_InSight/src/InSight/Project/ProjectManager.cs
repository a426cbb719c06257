/*
 * Owns the current ProjectData and relays its change notifications to subscribers as events. Each
 * On* method is called by ProjectData and raises the matching event through Caliburn.Micro's
 * Execute.OnUIThread, so handlers run on the UI thread. OnImagesChanged chooses ImagesChangedEvent
 * when images were added or removed, and ImageContentChangedEvent otherwise.
 */
using System.Collections.Generic;
using P1Infrastructure.Logging;
using System;
using System.Windows;
using System.Windows.Threading;
using Caliburn.Micro;

namespace InSight.Project
{
    class ProjectManager
    {
        public ProjectManager(bool enableImageRemoval)
        {
            // The project is created inside this constructor, so the clear event it raises while
            // being built finds no subscribers.
            CurrentProject = new ProjectData(this, enableImageRemoval);
        }

        // ImageChanged
        public event Action<ProjectData> ImagesChangedEvent;
        // ImageAdded
        public event Action<ProjectData, List<ImageData>, bool> ImagesAddedEvent;
        // ImageRemoved
        public event Action<ProjectData, List<ImageData>> ImagesRemovedEvent;
        // Clear
        public event Action<ProjectData> ImagesClearEvent;
        // ImageContentChanged
        public event Action<ProjectData> ImageContentChangedEvent;


        internal ProjectData CurrentProject { get; private set; }

        public void OnImagesChanged(ProjectData project, bool addedOrRemovedImages)
        {
            if (addedOrRemovedImages)
            {
                Execute.OnUIThread(() =>
                {
                    ImagesChangedEvent?.Invoke(project);
                });
            }
            else
            {
                Execute.OnUIThread(() =>
                {
                    ImageContentChangedEvent?.Invoke(project);
                });
            }
        }

        /// <summary>
        /// forceAdd is passed through unchanged; ProjectData sets it to true when hidden images
        /// become visible again.
        /// </summary>
        public void OnImagesAdded(ProjectData project, List<ImageData> images, bool forceAdd = false)
        {
            Execute.OnUIThread(() =>
            {
                ImagesAddedEvent?.Invoke(project, images, forceAdd);
            });
        }

        public void OnImagesRemoved(ProjectData project, List<ImageData> images)
        {
            Execute.OnUIThread(() =>
            {
                ImagesRemovedEvent?.Invoke(project, images);
            });
        }

        public void OnImagesClear(ProjectData project)
        {
            Execute.OnUIThread(() =>
            {
                ImagesClearEvent?.Invoke(project);
            });
        }
    }
}
