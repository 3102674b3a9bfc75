using System;
using System.Collections.Generic;

namespace RalveLin
{
    /// <summary>
    /// The undo and redo stacks of a project. Changes report their ReversibleChange through
    /// AddUndoStep; the changes of one UndoFrame (or ExecuteAtomic) are undone together.
    /// While a step is undone, the steps that the undo records go onto the redo stack.
    /// </summary>
    public class UndoRedoSystem
    {
        private readonly List<List<ReversibleChange>> undoStack = new List<List<ReversibleChange>>();
        private readonly List<List<ReversibleChange>> redoStack = new List<List<ReversibleChange>>();
        private List<ReversibleChange> openFrame;
        private int frameDepth;
        private int suppressed;
        private bool undoing;
        private bool redoing;

        public UndoRedoSystem()
        {
            MaxUndoSteps = 100;
        }

        /// <summary>
        /// Number of undo steps kept; 0 disables undo.
        /// </summary>
        public int MaxUndoSteps { get; set; }

        /// <summary>
        /// True while an undo or redo step is being applied.
        /// </summary>
        public bool IsApplyingChange
        {
            get { return undoing || redoing; }
        }

        /// <summary>
        /// Opens a frame: all steps added until the returned object is disposed form one undo step.
        /// </summary>
        public IDisposable UndoFrame
        {
            get
            {
                OpenFrame();
                return new Frame(this);
            }
        }

        private sealed class Frame : IDisposable
        {
            private UndoRedoSystem owner;
            public Frame(UndoRedoSystem owner) { this.owner = owner; }
            public void Dispose()
            {
                if (owner == null) return;
                owner.CloseFrame();
                owner = null;
            }
        }

        private void OpenFrame()
        {
            if (frameDepth == 0) openFrame = new List<ReversibleChange>();
            ++frameDepth;
        }

        private void CloseFrame()
        {
            if (frameDepth == 0) return;
            --frameDepth;
            if (frameDepth == 0)
            {
                List<ReversibleChange> frame = openFrame;
                openFrame = null;
                if (frame.Count > 0) Push(frame);
            }
        }

        private void Push(List<ReversibleChange> step)
        {
            if (undoing)
            {
                redoStack.Add(step);
                return;
            }
            if (MaxUndoSteps <= 0) return;
            undoStack.Add(step);
            while (undoStack.Count > MaxUndoSteps) undoStack.RemoveAt(0);
            if (!redoing) redoStack.Clear();
        }

        public void AddUndoStep(ReversibleChange step)
        {
            if (step == null || suppressed > 0) return;
            if (frameDepth > 0) openFrame.Add(step);
            else Push(new List<ReversibleChange> { step });
        }

        /// <summary>
        /// Executes the action so that all the changes it makes are one undo step.
        /// </summary>
        public void ExecuteAtomic(Action action)
        {
            OpenFrame();
            try { action(); }
            finally { CloseFrame(); }
        }

        /// <summary>
        /// Executes an update of data derived from the document: it records no undo step.
        /// </summary>
        public void UpdateDerivedData(Action action)
        {
            ++suppressed;
            try { action(); }
            finally { --suppressed; }
        }

        public bool CanUndo()
        {
            return undoStack.Count > 0;
        }

        public bool CanRedo()
        {
            return redoStack.Count > 0;
        }

        public object PeekLastUndoStep()
        {
            return undoStack.Count > 0 ? undoStack[undoStack.Count - 1] : null;
        }

        public object PeekLastRedoStep()
        {
            return redoStack.Count > 0 ? redoStack[redoStack.Count - 1] : null;
        }

        public bool UndoLastStep()
        {
            if (undoStack.Count == 0 || IsApplyingChange) return false;
            List<ReversibleChange> step = undoStack[undoStack.Count - 1];
            undoStack.RemoveAt(undoStack.Count - 1);
            undoing = true;
            try { Apply(step); }
            finally { undoing = false; }
            return true;
        }

        public bool RedoLastStep()
        {
            if (redoStack.Count == 0 || IsApplyingChange) return false;
            List<ReversibleChange> step = redoStack[redoStack.Count - 1];
            redoStack.RemoveAt(redoStack.Count - 1);
            redoing = true;
            try { Apply(step); }
            finally { redoing = false; }
            return true;
        }

        private void Apply(List<ReversibleChange> step)
        {
            // the reverse steps recorded by the changes form one step on the other stack
            OpenFrame();
            try
            {
                for (int i = step.Count - 1; i >= 0; --i) step[i].Undo();
            }
            finally { CloseFrame(); }
        }

        public void Clear()
        {
            undoStack.Clear();
            redoStack.Clear();
        }
    }
}
