/*
 * Turns a flat list of cost-object rows, each with an Order position and an Indent depth, into a
 * tree of nodes and leaves, then walks that tree. AssignParentness must run on the list before
 * BuildTree, which picks node or leaf by isParent. Each node's BuildTree takes the rows after its
 * own Order while they are deeper than itself, recursing into parent rows and returning the last
 * Order taken.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace TPDomain
{
	#region TPCostObjectList Class
	public class TPCostObjectList
	{
		public List<TPCostObjectListElement> coList { get; set; }

		public TPCostObjectList()
		{
			coList = new List<TPCostObjectListElement>();
		}

		public void AssignParentness()
		{
			foreach (TPCostObjectListElement e in this.coList)
			{
				// A row is a parent only when the next Order is exactly one Indent deeper; e.g.
				// Order 4 at Indent 1 followed by Order 5 at Indent 2 marks row 4.
				if (this.coList.Where(q => q.Order == e.Order + 1 && q.Indent == e.Indent + 1).Count() > 0)
				{
					e.isParent = true;
				}
			}
		}
	}

	public class TPCostObjectListElement
	{
		#region Properties
		public Guid Id { get; set; }
		public int Order { get; set; }
		public int Indent { get; set; }
		public bool isParent { get; set; }
		public string CODefName { get; set; }
		public string COIntName { get; set; }
		public string COCustName { get; set; }
		public string WorksheetName { get; set; }
		public List<TPActivity> myActs { get; private set; }
		/// <summary>
		/// Stays null until SetMetricData assigns the given dictionary.
		/// </summary>
		public SortedDictionary<string, string> Metrics { get; private set; }
		#endregion

		#region Constructors
		public TPCostObjectListElement()
		{
			this.Id = Guid.Empty;
			this.Order = 0;
			this.Indent = 0;
			this.isParent = false;
			this.WorksheetName = String.Empty;
			this.myActs = new List<TPActivity>();
		}
		#endregion

		#region Methods
		public void SetMetricData(SortedDictionary<string, string> data)
		{
			this.Metrics = data;
		}
		public void AddActivity(TPActivity act)
		{
			this.myActs.Add(act);
		}
		#endregion
	}
	#endregion

	public class TPCostObjectNode : TPCostObjectBase
	{
		#region Properties
		private List<TPCostObjectBase> children;
		#endregion

		#region Constructors
		public TPCostObjectNode(TPCostObjectListElement e, TPCostObjectBase parent)
			: base(e, parent, false)
		{
			this.children = new List<TPCostObjectBase>();
		}

		public TPCostObjectNode(TPCostObjectListElement e, TPCostObjectBase parent, bool setInputs)
			: base(e, parent, setInputs)
		{
			this.children = new List<TPCostObjectBase>();
		}
		#endregion

		#region Overriden Methods
		public override List<TPCostObjectBase> GetChildren()
		{
			return this.children;
		}
		#endregion

		#region Methods
		/// <summary>
		/// Returns the highest Order this subtree took, so the caller resumes after it. Example:
		/// this at Order 3 Indent 1, then rows 4 (Indent 2, leaf), 5 (Indent 2, parent), 6 (Indent
		/// 3), 7 (Indent 1): row 4 sets currentOrder to 4, the child built at 5 takes 6 and returns
		/// 6, and row 7 is not deeper, so 6 is returned.
		/// </summary>
		public int BuildTree(TPCostObjectList list, bool setInputs)
		{
			TPCostObjectBase t = null;
			Boolean found = true;
			int currentOrder = myCO.Order;

			while (found)
			{
				int nextOrder = currentOrder + 1;
				// Any deeper Indent qualifies, not just one level down; if several rows share an
				// Order, First takes the earliest in the list.
				IEnumerable<TPCostObjectListElement> qName = from q in list.coList where q.Order == nextOrder && q.Indent > myCO.Indent select q;
				if (qName.Count() == 0)
				{
					found = false;
				}
				else
				{
					TPCostObjectListElement tcoList = qName.First();
					if (tcoList == null)
						throw new Exception("BuildTree unable to cast TPCostObjectListElement");

					if (tcoList.isParent)
					{
						t = new TPCostObjectNode(tcoList, this, setInputs);
						t.SendMessage += new EventHandler(GetMsgFromNodes);
						currentOrder = ((TPCostObjectNode)t).BuildTree(list, setInputs);
						this.children.Add(t);
					}
					else
					{
						t = new TPCostObjectLeaf(tcoList, this, setInputs);
						t.SendMessage += new EventHandler(GetMsgFromNodes);
						this.children.Add(t);
						currentOrder++;
					}
				}
			}

			return currentOrder;
		}
		public override TPCostObjectBase GetChildByOrder(int order)
		{
			TPCostObjectBase res = null;

			// Searches depth-first, this node before its children; returns null when no node in
			// the subtree has the Order.
			if (this.Order == order)
				res = this;
			else
			{
				foreach (TPCostObjectBase t in this.children)
				{
					res = t.GetChildByOrder(order);
					if (res != null)
						break;
				}
			}

			return res;
		}
		public override void SetPath(string parentPath)
		{
			// Indent-zero nodes pass the parent path on unchanged; otherwise parent path "A" and
			// name "B" give "A.B".
			if (this.Indent == 0)
				this.path = parentPath;
			else
				this.path = parentPath + "." + this.COCustName;

			foreach (TPCostObjectBase t in this.children)
			{
				t.SetPath(this.path);
			}
		}
		public override void GetTPCOBasesAtDepth(int depth, ref List<TPCostObjectBase> baseList)
		{
			if (this.Indent == depth)
				baseList.Add(this);

			foreach (TPCostObjectBase t in this.children)
			{
				t.GetTPCOBasesAtDepth(depth, ref baseList);
			}
		}
		/// <summary>
		/// Replaces all existing children with the given child instead of appending it.
		/// </summary>
		public override TPCostObjectBase AddChildNode(TPCostObjectBase child)
		{
			this.children.Clear();
			this.children.Add(child);
			return child;
		}
		public override void GetParentSystemCO(ref List<TPCo> sysList, ref SortedList<int, int> curSystems)
		{
			// A System row records its Order under its Indent, overwriting any earlier system at
			// that depth, and gets one TPCo per distinct Order whose first kid is the row itself.
			if (this.myCO.CODefName == "System" || this.myCO.CODefName == "System Folder")
			{
				TPCo ch = null;
				curSystems[this.myCO.Indent] = this.myCO.Order;

				if (!sysList.Where(z => z.Order == this.myCO.Order.ToString()).Any())
				{
					ch = new TPCo() { Name = this.myCO.COCustName, Order = this.myCO.Order.ToString() };
					sysList.Add(ch);

					TPCo kid = new TPCo() { Name = this.myCO.COCustName, Order = this.myCO.Order.ToString() };
					ch.kids.Add(kid);
				}
			}
			else
			{
				int closestCO = -1;
				int closestDistance = Int32.MaxValue;
				TPCo kid;

				// Picks the recorded Order that gives the smallest value of this Order minus it;
				// e.g. {0:1, 2:5} with this Order 8 gives 7 and 3, so 5 wins. With nothing
				// recorded it stays at -1.
				foreach (KeyValuePair<int, int> kvp in curSystems)
				{
					int dist = this.myCO.Order - kvp.Value;
					if (dist < closestDistance)
					{
						closestCO = kvp.Value;
						closestDistance = dist;
					}
				}

				var FindCO = from s in sysList where s.Order == closestCO.ToString() select s;
				if (!FindCO.Any())
				{
					throw new Exception(String.Format("{0} : {1} not found in the SysList container, but it should have been found.", this.myCO.COCustName, this.myCO.Order));
				}

				kid = new TPCo() { Name = this.myCO.COCustName, Order = this.myCO.Order.ToString() };
				FindCO.First().kids.Add(kid);
			}

			// Children are visited after this node, so a System row is recorded before its
			// descendants look it up.
			foreach (TPCostObjectBase t in this.children)
			{
				t.GetParentSystemCO(ref sysList, ref curSystems);
			}
		}
		#endregion
	}
}
