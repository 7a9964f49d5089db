/*
 * Lists Qc option set items from the default source or from a loaded XDocument. Single items can
 * be added, edited, deleted and fetched, with an includeOptSels flag on fetch. Saving an item's
 * status is a call of its own, separate from a full edit, and it returns a boolean.
 */
using GarbeRen.DataIsolation.DTOs;
using System.Collections.Generic;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IQcOptionSetItemDao
{
	List<QcOptionSetItemDto> GetQcOptionSetItems();
	List<QcOptionSetItemDto> GetQcOptionSetItems(XDocument xdoc);
	bool AddQcOptionSetItem(QcOptionSetItemDto item);
	bool EditQcOptionSetItem(QcOptionSetItemDto item, QcOptionSetItemDto updated);
	bool DelQcOptionSetItem(QcOptionSetItemDto item);
	bool SaveQcOptionSetItemStatus(QcOptionSetItemDto item);
	QcOptionSetItemDto GetQcOptionSetItem(QcOptionSetItemDto item, bool includeOptSels);
}
