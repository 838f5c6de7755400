/*
 * Extends the GuiLabs undo manager with a switch that turns recording off and with a cancel
 * mechanism. BeginCancel records a no-op marker and pushes it on CancelStack. While CancelFlag is
 * set, the next action recorded through RecordActionEx, or the next transaction created through
 * CreateCancelTransaction, is also pushed as a cancel point. Cancel pops the newest point and
 * undoes back to and including it, and EndCancel discards every point.
 */
using GuiLabs.Undo;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;

namespace Zenvitor.LightEditorPro.Undo
{
    class ActionManagerEx:ActionManager
    {
        public bool RecordAction { get; set; } = true;

        public ActionManagerEx() { }

        public Stack<IAction> CancelStack { get; set; } = new Stack<IAction>();

        public bool CancelFlag { get; set; } = false;


        [MethodImpl(MethodImplOptions.Synchronized)]
        public void RunWithOutUndo(Action action)
        {
            // Saves and restores the earlier value instead of setting true, so nested calls keep
            // the outer setting; exceptions from the action are caught and discarded, so the
            // restore still runs when it throws.
            bool previousRecordAction = RecordAction;
            RecordAction = false;

            try { action.Invoke(); }
            catch (Exception) { }

            RecordAction = previousRecordAction;
        }

        public void RecordActionEx(IAction action)
        {
            if (RecordAction)
            {
                if (CancelFlag)
                {
                    CancelStack.Push(action);
                    CancelFlag = false;
                }
                base.RecordAction(action);
            }
        }

        public Transaction CreateCancelTransaction()
        {
            Transaction transaction = Transaction.Create(this,false);

            if (CancelFlag)
            {
                CancelStack.Push(transaction);
                CancelFlag = false;
            }

            return transaction;
        }

        public void Cancel()
        {
            if (CancelStack.Count > 0)
            {
                IAction action = CancelStack.Pop();
                // A popped point that is no longer among the undoable actions is dropped with no
                // undo at all.
                if(!EnumUndoableActions().Contains(action))
                {
                    return;
                }
                // Undoes until the popped point is the last undoable action, then undoes the point
                // itself, rolling back everything recorded after it.
                while (EnumUndoableActions().Last() != action)
                {
                    Undo();
                }
                Undo();
            }
        }

        public void BeginCancel()
        {
            CancelFlag = false;
            CancelStack.Clear();
            CallMethodAction action = new CallMethodAction(delegate { }, delegate { });
            CancelStack.Push(action);

            // The top open transaction is taken off and the stack cleared so the marker is
            // recorded outside any transaction; the taken transaction is then reopened.
            Transaction transaction = null;
            if (TransactionStack != null)
            {
                transaction = TransactionStack.Count() > 0 ? TransactionStack.Pop() : null;
                TransactionStack.Clear();
            }

            base.RecordAction(action);

            if (transaction != null)
            {
                OpenTransaction(transaction);
            }
        }

        public void EndCancel()
        {
            CancelFlag = false;
            CancelStack.Clear();
        }
    }
}
