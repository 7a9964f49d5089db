/*
 * Pairs a file name with its project detail categories, held in an observable collection that
 * starts empty.
 */
using System.Collections.ObjectModel;

namespace GarbeRen.DataIsolation.DTOs
{
	public class ProjectDetailsFileDto
	{
		public string FileName { get; set; }
		public ObservableCollection<ProjectDetailsCategoryDto> ProjectDetails { get; set; } = new();
	}
}
