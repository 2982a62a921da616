/*
 * Input element that hosts an arbitrary WinForms control inside a nested ControlHostElement,
 * forwarding size, enabled state and focus to it. While focused it registers an application-wide
 * message filter so Tab and Shift+Tab pressed in the hosted control, or any of its child windows,
 * go through the panel's own key handling. Losing focus or disposal removes the filter. The nested
 * element records the control's default size the first time it is parented and uses it for
 * auto-sizing, storing the unzoomed result back on the input component.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Reflection;
using C1.Framework;

namespace C1.Win.C1InputPanel
{
	internal class XInputControlHost : XInputElement
	{
		#region Data members
		InputControlHostElement _host = null;
		TabHandlingMessageFilter _tabHandler;
		bool _messageFilterAdded = false;
		bool _positionInvalidate = false;
		bool _supportScrollAfterFocus = false;
		#endregion

		#region Constructors
		internal XInputControlHost( InputControlHost inputControlHost )
			: base( inputControlHost )
		{
			_tabHandler = new TabHandlingMessageFilter( this );
		}
		#endregion

		#region Initialization
		/// <summary>
		/// Performs control-specific initialization.
		/// </summary>
		protected override void Initialize()
		{
			base.Initialize();
			_host = new InputControlHostElement( this );
			Children.Add( _host );
			SupportScrollAfterFocus = true;
		}
		#endregion

		#region Destruction
		internal override void Dispose()
		{
			// Removes the filter and raises the unsubscribe notification before detaching the
			// control from the host and its parent, then disposes it.
			Control control = this.Control;
			if ( control != null )
			{
				DetachTabHandler();
				InputControlHost.RaiseOnUnsubscribeControlEvents( control );
				this.Control = null;
				control.Parent = null;
				control.Dispose();
			}
			if ( _host != null )
			{
				_host.Dispose();
				_host = null;
			}
		}
		#endregion

		#region Properties
		internal Control Control
		{
			get
			{
				// Valid only after Initialize has created _host.
				return _host.Control;
			}
			set
			{
				_host.Control = value;
			}
		}

		internal bool SupportScrollAfterFocus
		{
			get
			{
				return _supportScrollAfterFocus;
			}
			set
			{
				_supportScrollAfterFocus = value;
			}
		}
		#endregion

		#region XInputElement stuff

		internal override int ElementHeight
		{
			get
			{
				return _host.Height;
			}
			set
			{
				_host.Height = value;
			}
		}

		internal override int ElementWidth
		{
			get
			{
				return _host.Width;
			}
			set
			{
				_host.Width = value;
			}
		}

		internal override Element ContentElement
		{
			get
			{
				return _host;
			}
		}

		internal override void ApplyStyleSet(XStyleSet xss)
		{
			UpdateHW();

			InputStyle style = xss.InputStyle;
			CustomStyle customStyle = InputComponent.Style;
			Style = customStyle.GetElementStyle( this, xss[XCoreStyles.SpreadContents] );
		}

		internal override void ApplyTheme( InputTheme.StyleSet tss )
		{
			UpdateHW();

			CustomStyle customStyle = InputComponent.Style;
			Style = customStyle.CustomizeStyle( tss[CoreStyles.OuterElement] );

			UpdatePadding();
		}

		protected override void OnStateChanged( ElementFlags oldFlags )
		{
			if ( _host != null )
			{
				if ( Enabled != ( ( oldFlags & ElementFlags.IsEnabled ) == ElementFlags.IsEnabled ) )
				{
					// Enabled changes go straight to the hosted control. A visibility change only
					// sets a flag that CheckVisibleChanged reports once and then clears.
					SetControlEnabled( _host.Control, Enabled );
				}

				if ( Visible != ( ( oldFlags & ElementFlags.IsVisible ) == ElementFlags.IsVisible ) )
				{
					_positionInvalidate = true;
				}
			}
		}


		public override void OnGotFocus(EventArgs e)
		{
			// Focus is handed to the embedded control first. With scroll-after-focus off, the base
			// handling is skipped and the element is just made hot.
			Control.Focus(); // because of the embedded focused controls
			if ( SupportScrollAfterFocus )
			{
				base.OnGotFocus(e);
			}
			else
			{
				IsHot = true;
			}

			AttachTabHandler();
		}

		public override void OnLostFocus(EventArgs e)
		{
			base.OnLostFocus(e);
			DetachTabHandler();
		}

		public override void OnValidating(CancelEventArgs e)
		{
		}

		public override void OnValidated(EventArgs e)
		{
		}

		internal bool CheckVisibleChanged()
		{
			if ( _positionInvalidate )
			{
				_positionInvalidate = false;
				return true;
			}
			return false;
		}
		#endregion

		#region Helping methods

		private void AttachTabHandler()
		{
			// The flag keeps attach and detach idempotent, so repeated focus events register the
			// filter at most once.
			if ( !_messageFilterAdded )
			{
				Application.AddMessageFilter( _tabHandler );
				_messageFilterAdded = true;
			}
		}

		private void DetachTabHandler()
		{
			if ( _messageFilterAdded )
			{
				Application.RemoveMessageFilter( _tabHandler );
				_messageFilterAdded = false;
			}
		}

		private InputControlHost InputControlHost 
		{
			get
			{
				return ( InputControlHost ) InputComponent;
			}
		}
		#endregion

		#region InputControlHostElement class

		internal class InputControlHostElement : ControlHostElement, IDisposable
		{
			#region Data members
			XInputControlHost owner;
			int _widthDef = -1;
			int _heightDef = -1;
			Control _symbolicControl;
			#endregion

			#region Constructors
			internal InputControlHostElement( XInputControlHost owner ) : base()
			{
				this.owner = owner;
			}
			#endregion

			#region Destruction
			public void Dispose()
			{
				Dispose(true);
				GC.SuppressFinalize(this);
			}

			protected virtual void Dispose( bool disposing )
			{
				if ( disposing && _symbolicControl != null )
				{
					_symbolicControl.Dispose();
					_symbolicControl = null;
				}
			}
			#endregion

			#region Properties
			/// <summary>
			/// The default width of the control held; -1 if unspecified (changes with Control strerch)
			/// </summary>
			public int DefaultWidth
			{
				get
				{
					return _widthDef;
				}
			}

			/// <summary>
			/// The default height of the control held; -1 if unspecified (changes with Control stretch)
			/// </summary>
			public int DefaultHeight
			{
				get
				{
					return _heightDef;
				}
			}
			#endregion

			#region Overridden ControlHostElement stuff

			public override void ApplyStyle()
			{
				if ( base.Control != null )
				{
					base.Control.Enabled = IsEnabled;
				}
			}

			public override void OnMouseEnter(EventArgs e)
			{
				IsHot = true;
			}

			public override void UpdateControlBounds()
			{
				C1InputPanel inputPanel = owner.InputComponent.InputPanel;

				// Captured before the base call; the sizing below runs only on the call where the
				// control first gains a parent.
				bool notParented = base.Control.Parent == null;

				base.UpdateControlBounds();

				if ( notParented && base.Control.Parent != null )
				{
					// Setup preferred control sizes
					if ( _widthDef <= 0 )
					{
						Size prefSize = Size.Empty;
						// this gets us around the problem with masked edit allstar for example
						PropertyInfo pi = base.Control.GetType().GetProperty( "DefaultSize", BindingFlags.NonPublic | BindingFlags.Instance );
						if ( pi != null )
						{
							prefSize = ( Size ) pi.GetValue( base.Control, new object[0] );
							if ( inputPanel != null )
							{
								prefSize = inputPanel.ZoomSize( prefSize );
							}
						}
						else
						{
							prefSize = base.Control.Size;
						}
						_widthDef = prefSize.Width;
						_heightDef = prefSize.Height;
					}

					if ( AutoSize )
					{
						// Auto size is the default size plus the render style's insets. It is
						// applied in pixels here and stored on the input component in unzoomed
						// units.
						Rectangle r = ContentBounds;
						r.Width = _widthDef;
						r.Height = _heightDef;
						r = RenderStyle.Inflate( r );

						if ( AutoWidth )
						{
							Width = r.Width;
							if ( inputPanel != null )
							{
								owner.InputComponent.ElementWidth = inputPanel.Unzoom( r.Width );
							}
						}
						if ( AutoHeight )
						{
							Height = r.Height;
							if ( inputPanel != null )
							{
								owner.InputComponent.ElementHeight = inputPanel.Unzoom( r.Height );
							}
						}
					}

					// Should be done because different nested controls may work different when unparented.
					if ( owner.Focused )
					{
						base.Control.Focus();
					}
				}
			}
			#endregion

			#region Protected host control creation

			protected override Control HostPanel
			{
				get
				{
					// Created once on first access and disposed by Dispose(bool).
					if ( _symbolicControl == null )
					{
						_symbolicControl = new Panel();
						_symbolicControl.Tag = this; // keep the Control and InputControlHostElement still connected
						_symbolicControl.Margin = Padding.Empty;
					}
					return _symbolicControl;
				}
			}
			#endregion
		}
		#endregion

		#region TabHandlingMessageFilter class

		class TabHandlingMessageFilter : IMessageFilter
		{
			XInputControlHost owner;

			public TabHandlingMessageFilter( XInputControlHost owner )
			{
				this.owner = owner;
			}

			public bool PreFilterMessage(ref Message m)
			{
				// Only Tab key-downs count, and only while the hosted control has a handle. The
				// target window's parent chain is walked up until it reaches the control or ends,
				// so nested child windows match too. When the parent XView handles element focus,
				// plain Tab or Shift+Tab returns its IsInputKey verdict, and true consumes the
				// message before dispatch.
				if ( m.Msg == NativeMethods.WM_KEYDOWN )
				{
					if ( (int) m.WParam == NativeMethods.VK_TAB )
					{
						Control ctl = owner.Control;
						if ( ctl.IsHandleCreated )
						{
							IntPtr p = m.HWnd;

							IntPtr me = ctl.Handle;
							while ( p != me && p != IntPtr.Zero )
							{
								p = NativeMethods.GetParent( p );
							}
							// we now know that the message dispatched to the child window
							if ( p == me )
							{
								XView xview = ctl.Parent as XView;
								if ( xview != null && xview.HandleElementFocus )
								{
									Keys modKeys = Control.ModifierKeys;
									if ( modKeys == Keys.None )
									{
										return xview.IsInputKey( ctl, Keys.Tab );
									}
									else if ( modKeys == Keys.Shift )
									{
										return xview.IsInputKey( ctl, Keys.Shift | Keys.Shift | Keys.Tab );
									}
								}
							}
						}
					}
				}
				return false;
			}
		}
		#endregion
	}
}
