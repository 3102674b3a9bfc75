using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using RalveLin.Attribute;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// The playback of an animation view: a schedule runs from a start to an end time at a speed (repeated as
    /// <see cref="AnimatedView.RepeatMode"/> says); the drives of the model take the positions of the schedule and the
    /// moved objects are shown where their drives carry them.
    /// </summary>
    public partial class AnimatedView
    {
        private System.Windows.Forms.Timer playbackTimer;
        private readonly Stopwatch playbackClock = new Stopwatch();
        private Schedule playing;
        private double playStart, playEnd, playSpeed, playOffset;
        private Dictionary<IDrive, double> positionsBeforePlay;

        /// <summary>True if objects on <paramref name="layer"/> are shown in this view.</summary>
        public bool IsVisible(Layer layer) => IsLayerVisible(layer);

        /// <summary>The time of the schedule that is shown now.</summary>
        public double CurrentTime { get; private set; }

        /// <summary>Brings this view to the front of the frame (after its configuration was changed).</summary>
        public void SelectUpdatedTab()
        {
            if (frame != null && frame.AllViews.Contains(this) && !ReferenceEquals(frame.ActiveView, this)) frame.ActiveView = this;
        }

        /// <summary>Plays <paramref name="schedule"/> from <paramref name="start"/> to <paramref name="end"/> at <paramref name="speed"/>
        /// (schedule time per second).</summary>
        public void StartAnimation(Schedule schedule, double start, double end, double speed)
        {
            StopTimer();
            if (positionsBeforePlay == null) positionsBeforePlay = Model.AllDrives.ToDictionary(d => d, d => d.Position);
            playing = schedule;
            playStart = start;
            playEnd = end;
            playSpeed = speed;
            playOffset = 0.0;
            IsRunning = true;
            IsPaused = false;
            ShowTime(start);
            playbackClock.Restart();
            StartTimer();
        }

        /// <summary>Holds the animation at the current time.</summary>
        public void PauseAnimation()
        {
            if (!IsRunning || IsPaused) return;
            playOffset += playbackClock.Elapsed.TotalSeconds;
            playbackClock.Reset();
            StopTimer();
            IsPaused = true;
        }

        /// <summary>Continues a paused animation.</summary>
        public void ResumeAnimation()
        {
            if (!IsPaused) return;
            IsPaused = false;
            IsRunning = true;
            playbackClock.Restart();
            StartTimer();
        }

        /// <summary>Ends the playback; the drives go back to the positions they had before it started.</summary>
        public void StopAnimation()
        {
            StopTimer();
            playbackClock.Reset();
            IsRunning = false;
            IsPaused = false;
            playing = null;
            if (positionsBeforePlay != null)
            {
                foreach (KeyValuePair<IDrive, double> p in positionsBeforePlay) p.Key.Position = p.Value;
                positionsBeforePlay = null;
            }
            InvalidateAll();
        }

        /// <summary>
        /// Advances the playback by the time that passed: the schedule time runs with the speed from the start to the
        /// end; at the end it stops (Once), starts again (Infinite) or starts again until RepeatCount runs are done (Count).
        /// </summary>
        public void Step()
        {
            if (playing == null || !IsRunning || IsPaused) return;
            double elapsed = (playOffset + playbackClock.Elapsed.TotalSeconds) * playSpeed;
            double length = playEnd - playStart;
            if (length <= 0.0) { ShowTime(playEnd); FinishRun(); return; }
            int run = (int)Math.Floor(elapsed / length);
            bool finished = RepeatMode == AnimationRepeatMode.Once ? run >= 1
                : RepeatMode == AnimationRepeatMode.Count && run >= Math.Max(1, RepeatCount);
            if (finished) { ShowTime(playEnd); FinishRun(); return; }
            ShowTime(playStart + (elapsed - run * length));
        }

        private void FinishRun()
        {
            StopTimer();
            playbackClock.Reset();
            IsRunning = false;
            IsPaused = false;
        }

        private void ShowTime(double time)
        {
            CurrentTime = time;
            playing?.SetTime(time);
            InvalidateAll();
        }

        private void StartTimer()
        {
            if (playbackTimer == null)
            {
                playbackTimer = new System.Windows.Forms.Timer { Interval = 40 };
                playbackTimer.Tick += (s, e) => Step();
            }
            playbackTimer.Start();
        }

        private void StopTimer()
        {
            playbackTimer?.Stop();
        }

        /// <summary>
        /// While an animation runs or pauses, the objects of drives are shown moved by their drives; otherwise the view
        /// paints like any other.
        /// </summary>
        public override void OnPaint(System.Windows.Forms.PaintEventArgs e)
        {
            if (!IsRunning && !IsPaused) { base.OnPaint(e); return; }
            IPaintTo3D paintTo3D = Canvas?.PaintTo3D;
            if (paintTo3D == null || Model == null) return;
            Rectangle extent = e != null ? e.ClipRectangle : DisplayRectangle;
            PaintHandlers(PaintBuffer.DrawingAspect.Background, extent, paintTo3D);
            foreach (IGeoObject go in Model)
            {
                if (!go.IsVisible || (go.Layer != null && !IsLayerVisible(go.Layer))) continue;
                IGeoObject shown = go;
                if (go.Drive != null)
                {
                    shown = go.Clone();
                    shown.Modify(DriveList.Movement(go.Drive));
                }
                shown.PaintTo3D(paintTo3D);
            }
            PaintHandlers(PaintBuffer.DrawingAspect.Drawing, extent, paintTo3D);
            PaintHandlers(PaintBuffer.DrawingAspect.UserInterface, extent, paintTo3D);
        }
    }
}
