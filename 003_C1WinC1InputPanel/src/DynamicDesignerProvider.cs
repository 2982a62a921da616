using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Collections.Generic;
using System.Windows.Forms;
#if !MODERNUI
using System.Windows.Forms.Design;
#endif

namespace C1.Win.C1InputPanel
{
	sealed class DynamicDesignerProvider : TypeDescriptionProvider
	{
		internal DynamicDesignerProvider ( TypeDescriptionProvider parent )
			: base(parent)
		{
		}

		public override ICustomTypeDescriptor GetTypeDescriptor(Type objectType, object instance)
		{
			if ( objectType.Assembly == typeof(C1InputPanel).Assembly )
			{
				IComponent comp = instance as IComponent;
				if ( comp != null && comp.Site != null)
					return new DesignerAttributeTypeDescriptor(base.GetTypeDescriptor(objectType, instance), comp);
			}
			return base.GetTypeDescriptor(objectType, instance);
		}
	}

	sealed class DesignerAttributeTypeDescriptor : CustomTypeDescriptor
	{
		IServiceProvider _provider;

		internal DesignerAttributeTypeDescriptor ( ICustomTypeDescriptor parent, IComponent component )
			: base(parent)
		{
			if (component != null)
				_provider = component.Site;
		}

		public override AttributeCollection GetAttributes()
		{
			List<Attribute> result = new List<Attribute>();
			foreach (Attribute attribute in base.GetAttributes())
			{
				DesignerAttribute designerAttribute = attribute as DesignerAttribute;
				if (designerAttribute != null && designerAttribute.DesignerBaseTypeName.StartsWith("System.ComponentModel.Design.IDesigner"))
				{
					ITypeResolutionService srv = null;
					if ( _provider != null )
						srv = (ITypeResolutionService)_provider.GetService(typeof(ITypeResolutionService));
					if ( srv != null && srv.GetType(designerAttribute.DesignerTypeName) == null )
					{
						DesignerAttribute ui = new DesignerAttribute("System.Windows.Forms.Design.ControlDesigner, System.Design");
						result.Add(ui);
						continue;
					}
				}
				result.Add(attribute);
			}
			return new AttributeCollection(result.ToArray());
		}
	}
}
