/*
 * Tracks a set of collapsable containers as a component that can be dropped onto a form, keeping
 * each container at most once. The trigger event setting is stored on the collection itself, so
 * the manager only passes it through. ActiveContainer scans the containers in order for the first
 * one whose body is shown. Explicit disposal clears the list first and then runs the normal
 * component disposal.
 */
using System;

using System.Drawing;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

using VelmeNex.StrataFrame.UI.Collections;

namespace VelmeNex.StrataFrame.UI.Windows.Forms
{

	[
		ToolboxBitmapAttribute(typeof(VelmeNex.StrataFrame.UI.Icons.IconFinder), "CollapseIconManager.bmp"),
		ToolboxItem(true)
	]
  public class StrataCollapsableContainerLinkManager : System.ComponentModel.Component, System.IDisposable
	{
    private const string SCCLM_BEHAVE = "StrataFrame: Behavior";

    private System.ComponentModel.IContainer components;
    private StrataCollapsableContainerCollection _Containers = new StrataCollapsableContainerCollection();

    public StrataCollapsableContainerLinkManager() {
      InitializeComponent();
    }
    
    /// <summary>
    /// Registers with the host container before initializing, so disposing the host also disposes
    /// this manager.
    /// </summary>
    public StrataCollapsableContainerLinkManager(System.ComponentModel.IContainer container) {
      /// <summary>
      /// Required for Windows.Forms Class Composition Designer support
      /// </summary>

      container.Add(this);
      InitializeComponent();
    }

    /// <summary>
    /// This explicit IDisposable.Dispose empties the list, then disposes the component as
    /// Component.Dispose does, through Dispose(bool).
    /// </summary>
    void System.IDisposable.Dispose() { 
			this._Containers.Clear();
			base.Dispose();
		}

		public void AddContainer(StrataCollapsableContainer container) {
			// The Contains check makes a repeated add do nothing, so enumeration and
			// ActiveContainer never see the same container twice.
			if (_Containers.Contains(container) == false)
				_Containers.Add(container);
		}
		
		/// <summary>
		/// Yields each item instead of returning the collection, so callers cannot change the list
		/// through the result.
		/// </summary>
		public IEnumerable<StrataCollapsableContainer> GetEnumerable() {
			foreach(StrataCollapsableContainer c in _Containers)
				yield return c;
		}
		
		public void RemoveContainer(StrataCollapsableContainer container) {
			if (_Containers.Contains(container) == true)
				_Containers.Remove(container);
		}

		[Browsable(false)]
		public StrataCollapsableContainer ActiveContainer { 
      get {
        // Returns the first shown container in add order, or null when the list is empty or no
        // body is shown.
        StrataCollapsableContainer cont = null;
        foreach(StrataCollapsableContainer c in _Containers) {
          if (c.IsBodyShown == true) {
            cont = c;
            break;
          }
        }
        return cont;
      }
		}

    [Category(SCCLM_BEHAVE), Description("Determines which event will trigger collapsing of other containers."), DefaultValue(StrataCollapsableContainerEventType.Opening)]
    public StrataCollapsableContainerEventType TriggerEvent { 
      get { return _Containers.TriggerEvent; }
      set {
        // Assigning the same value returns early, so the collection's setter is never called
        // needlessly.
        if (_Containers.TriggerEvent == value) 
          return;

        _Containers.TriggerEvent = value;
      }
    }

    protected override void Dispose(bool disposing)
    {
      // Owned components are released only on explicit disposal, not on the finalizer path.
      if( disposing ) {
        if(components != null) {
          components.Dispose();
        }
      }
      base.Dispose( disposing );
    }

    #region Designer Stuff...
    private void InitializeComponent() {
      this.components = new System.ComponentModel.Container();
    }
    #endregion
	}
}
