// Stand-in for SpreadsheetGear's undoable commands (SpreadsheetGear.Commands): insert and delete of cells,
// with the undo and redo stacks a workbook view keeps.
using System.Collections.Generic;

namespace SpreadsheetGear.Commands
{
    public class Command
    {
        private readonly IRange _range;
        private readonly bool _insert;
        internal Command(IRange range, bool insert) { _range = range; _insert = insert; }
        internal Dictionary<CellKey, Cell> Before;
        internal void Run()
        {
            var sheet = (Worksheet)_range.Worksheet;
            Before = new Dictionary<CellKey, Cell>(sheet.CellMap);
            if (_insert) _range.Insert(); else _range.Delete();
        }
        internal void Swap()
        {
            var sheet = (Worksheet)_range.Worksheet;
            var now = sheet.CellMap;
            sheet.CellMap = Before;
            Before = now;
        }
    }

    public class CommandManager
    {
        private readonly Stack<Command> _undo = new Stack<Command>(), _redo = new Stack<Command>();
        public Command CreateCommandInsert(IRange range) { return new Command(range, true); }
        public Command CreateCommandDelete(IRange range) { return new Command(range, false); }
        public void Execute(Command command) { command.Run(); _undo.Push(command); _redo.Clear(); }
        public bool CanUndo { get { return _undo.Count > 0; } }
        public bool CanRedo { get { return _redo.Count > 0; } }
        public void Undo() { var c = _undo.Pop(); c.Swap(); _redo.Push(c); }
        public void Redo() { var c = _redo.Pop(); c.Swap(); _undo.Push(c); }
    }
}
