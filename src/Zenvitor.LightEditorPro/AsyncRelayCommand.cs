using System;
using System.Threading.Tasks;
using System.Windows.Input;

namespace Zenvitor.LightEditorPro
{
    /// <summary>A command that runs an asynchronous method; it cannot run again while a run is going.</summary>
    public class AsyncRelayCommand : ICommand
    {
        private readonly Func<object, Task> execute;
        private readonly Func<object, bool> canExecute;
        private bool isRunning;

        public AsyncRelayCommand(Func<Task> execute, Func<bool> canExecute = null)
            : this(o => execute(), canExecute == null ? (Func<object, bool>)null : o => canExecute())
        {
        }

        protected AsyncRelayCommand(Func<object, Task> execute, Func<object, bool> canExecute)
        {
            this.execute = execute ?? throw new ArgumentNullException(nameof(execute));
            this.canExecute = canExecute;
        }

        public event EventHandler CanExecuteChanged
        {
            add { CommandManager.RequerySuggested += value; }
            remove { CommandManager.RequerySuggested -= value; }
        }

        public bool IsRunning => isRunning;

        public bool CanExecute(object parameter)
        {
            return !isRunning && (canExecute == null || canExecute(parameter));
        }

        public async void Execute(object parameter)
        {
            await ExecuteAsync(parameter);
        }

        public async Task ExecuteAsync(object parameter = null)
        {
            if (!CanExecute(parameter)) return;
            isRunning = true;
            CommandManager.InvalidateRequerySuggested();
            try
            {
                await execute(parameter);
            }
            finally
            {
                isRunning = false;
                CommandManager.InvalidateRequerySuggested();
            }
        }
    }

    public class AsyncRelayCommand<T> : AsyncRelayCommand
    {
        public AsyncRelayCommand(Func<T, Task> execute, Func<T, bool> canExecute = null)
            : base(o => execute((T)o), canExecute == null ? (Func<object, bool>)null : o => canExecute((T)o))
        {
        }
    }
}
