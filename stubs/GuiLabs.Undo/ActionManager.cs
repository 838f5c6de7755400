// Stand-in for the GuiLabs.Undo library, which is not served: an undo/redo history of actions
// with nested transactions, only the members that the light editor (012) calls.
using System;
using System.Collections.Generic;
using System.Linq;

namespace GuiLabs.Undo
{
    public interface IAction
    {
        void Execute();
        void UnExecute();
    }

    /// <summary>An action that keeps whether it has run; Execute and UnExecute each run once in turn.</summary>
    public abstract class AbstractAction : IAction
    {
        private bool executed;

        public void Execute()
        {
            if (executed) return;
            ExecuteCore();
            executed = true;
        }

        public void UnExecute()
        {
            if (!executed) return;
            UnExecuteCore();
            executed = false;
        }

        protected abstract void ExecuteCore();
        protected abstract void UnExecuteCore();
    }

    public class CallMethodAction : AbstractAction
    {
        private readonly Action execute;
        private readonly Action unExecute;

        public CallMethodAction(Action execute, Action unExecute)
        {
            this.execute = execute;
            this.unExecute = unExecute;
        }

        protected override void ExecuteCore() => execute?.Invoke();
        protected override void UnExecuteCore() => unExecute?.Invoke();
    }

    /// <summary>
    /// Actions recorded while it is open go into it; disposing it commits it to the manager as one
    /// action. A delayed transaction runs its actions only when committed.
    /// </summary>
    public class Transaction : IAction, IDisposable
    {
        private readonly List<IAction> actions = new List<IAction>();
        private readonly ActionManager manager;
        private readonly bool delayed;
        private bool committed;

        private Transaction(ActionManager manager, bool delayed)
        {
            this.manager = manager;
            this.delayed = delayed;
        }

        public static Transaction Create(ActionManager actionManager, bool delayed = true)
        {
            var transaction = new Transaction(actionManager, delayed);
            actionManager.OpenTransaction(transaction);
            return transaction;
        }

        internal void Add(IAction action)
        {
            if (!delayed) action.Execute();
            actions.Add(action);
        }

        public void Execute()
        {
            foreach (var action in actions) action.Execute();
        }

        public void UnExecute()
        {
            for (int i = actions.Count - 1; i >= 0; i--) actions[i].UnExecute();
        }

        public void Dispose()
        {
            if (committed) return;
            committed = true;
            manager.CommitTransaction(this, delayed);
        }
    }

    public class ActionManager
    {
        private readonly List<IAction> history = new List<IAction>();
        // Number of actions in history that are done; the rest can be redone.
        private int done;

        public event EventHandler CollectionChanged;

        /// <summary>The open transactions, innermost on top.</summary>
        public Stack<Transaction> TransactionStack { get; } = new Stack<Transaction>();

        public bool CanUndo => done > 0;
        public bool CanRedo => done < history.Count;

        /// <summary>Runs the action and adds it to the history, or to the open transaction.</summary>
        public void RecordAction(IAction action)
        {
            if (action == null) return;
            if (TransactionStack.Count > 0)
            {
                TransactionStack.Peek().Add(action);
                return;
            }
            action.Execute();
            AddToHistory(action);
        }

        public void OpenTransaction(Transaction transaction)
        {
            TransactionStack.Push(transaction);
        }

        internal void CommitTransaction(Transaction transaction, bool delayed)
        {
            if (TransactionStack.Count > 0 && TransactionStack.Peek() == transaction)
                TransactionStack.Pop();
            if (TransactionStack.Count > 0)
            {
                TransactionStack.Peek().Add(transaction);
                return;
            }
            if (delayed) transaction.Execute();
            AddToHistory(transaction);
        }

        public void Undo()
        {
            if (!CanUndo) return;
            done--;
            history[done].UnExecute();
            OnChanged();
        }

        public void Redo()
        {
            if (!CanRedo) return;
            history[done].Execute();
            done++;
            OnChanged();
        }

        public void Clear()
        {
            history.Clear();
            done = 0;
            TransactionStack.Clear();
            OnChanged();
        }

        /// <summary>The actions that can be undone, oldest first.</summary>
        public IEnumerable<IAction> EnumUndoableActions()
        {
            return history.Take(done).ToList();
        }

        private void AddToHistory(IAction action)
        {
            history.RemoveRange(done, history.Count - done);
            history.Add(action);
            done++;
            OnChanged();
        }

        private void OnChanged()
        {
            CollectionChanged?.Invoke(this, EventArgs.Empty);
        }
    }
}
