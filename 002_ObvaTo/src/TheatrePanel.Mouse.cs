/*
 * Turns mouse input on the theatre panel into player commands, scrolling and auto-hide panel
 * changes. OnMouseDown hit-tests in a fixed order and starts drags by setting flags such as
 * progressBarJump, volumeJump or a panel's ScrollbarJump, which OnMouseUp later clears.
 * OnMouseDown runs buttons and icons through ExecuteClickFunction and panel toggles through
 * ToggleAutoHidePanel; both end in a relayout and repaint when layout state changed. Most handlers
 * act only when isStandAlonePanel is set, and each reads activeElements once into a local.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using ObvaTo.Properties;
using System.Threading;

namespace ObvaTo
{
	public partial class Plugin
	{
		internal sealed partial class TheatrePanel : Control
		{
			protected override void OnMouseDown(MouseEventArgs e)
			{
				// Nothing here runs unless the panel is stand-alone, so lastMousePosition and
				// lastMouseMoveTime are not updated otherwise.
				if(isStandAlonePanel)
				{
					Element[] elements = activeElements;
					
					// A right click only opens the player menu and skips every hit test below.
					if(e.Button == MouseButtons.Right)
					{
						ShowPlayerMenu(e.Location);
						return;
					}
					
					// Starts from a fresh definition whose Action of 0 means "no hit", so the
					// later Action check needs no null test. The loop runs from the end, so the
					// last matching entry in autoHideClickToOpen wins.
					FunctionDefinition autoHideFunction = new FunctionDefinition();
					for(int i = autoHideClickToOpen.Count - 1; i >= 0; i--)
					{
						BoundedClickFunction boundedClickFunction = autoHideClickToOpen[i];
						if(boundedClickFunction.Bounds.Contains(e.Location))
						{
							// Keeps a reference to the list's own definition, so the
							// AutoSwitchActive and ActionIndex changes made below stay on that
							// entry.
							autoHideFunction = boundedClickFunction.OnClick;
							break;
						}
					}
					
					FunctionDefinition functionDefinition = null;
					int offset = 0;
					// Only the first bound containing the point counts. If its action is disabled
					// the search stops and functionDefinition stays null, so a later bound under
					// the same point is not tried.
					foreach(TheatrePanel.BoundedClickFunction bounded in clickFunctionList)
					{
						if(bounded.Bounds.Contains(e.Location))
						{
							if(!IsButtonEnabled(bounded.OnClick.Action)) break;
							
							offset = bounded.Index;
							functionDefinition = bounded.OnClick;
							break;
						}
					}
					
					// This loop sits outside the else-if chain below, so a text panel slider can
					// react and one of the later branches can still run for the same click.
					for(int i = 0; i < elements.Length; i++)
					{
						Element element = elements[i];
						ScrollablePanel panel = element.TextMultiLinePanel;
						if(panel != null && panel.SliderBounds.Contains(e.Location))
						{
							// The first two branches shift the panel by AutoScrollHeight in either
							// direction. A hit between SliderBounds.Y + SliderY and that plus
							// SliderHeight is on the thumb and starts a drag from ScrollMousePos.
							if(e.Y < panel.SliderBounds.Y)
							{
								SetTextPanelOffset(element, -panel.AutoScrollHeight);
							}
							else if(e.Y >= panel.SliderBounds.Bottom)
							{
								SetTextPanelOffset(element, panel.AutoScrollHeight);
							}
							else if(e.Y >= panel.SliderBounds.Y + panel.SliderY)
							{
								if(e.Y <= panel.SliderBounds.Y + panel.SliderY + panel.SliderHeight)
								{
									panel.ScrollbarJump = true;
									panel.ScrollMousePos = e.Location;
								}
							}
						}
					}
					
					// This is a copy of the tracks slider rectangle moved 8 pixels right for
					// hit-testing, so tracksPanel.SliderBounds itself is unchanged.
					Rectangle sliderBounds = tracksPanel.SliderBounds;
					sliderBounds.X += 8;
					Rectangle progressBarClickBounds = GetProgressBarClickBounds();
					// The branches below are checked in order and at most one runs, so the
					// progress bar takes priority over volume, the scroll panels, ratings, buttons
					// and auto-hide triggers.
					if(progressBarClickBounds.Contains(e.Location) && mbApiInterface.Player_GetPlayState.Invoke() != PlayState.Stopped)
					{
						GetActiveElement(TheatrePanel.ElementType.ProgressBarButton);
						// mouseDownOffset is half the button width when the click misses the
						// button, and the pointer's distance from the button's left edge minus 1
						// when it hits; for example a button at X=100 clicked at 110 gives 9.
						if(!progressButtonBounds.Contains(e.Location))
						{
							mouseDownOffset = progressButtonBounds.Width / 2;
						}
						else
						{
							mouseDownOffset = e.X - progressButtonBounds.X - 1;
						}
						progressBarJump = true;
						// The play state is saved before pausing, so OnMouseUp can resume playback
						// only if it was playing when the drag began.
						progressBarPreJumpState = mbApiInterface.Player_GetPlayState.Invoke();
						if(progressBarPreJumpState == PlayState.Playing)
						{
							mbApiInterface.Player_PlayPause.Invoke();
						}
						SetPlayerProgressFromPoint(e.Location);
					}
					else if(volumeSliderBounds.Contains(e.Location))
					{
						if(!volumeButtonBounds.Contains(e.Location))
						{
							mouseDownOffset = volumeButtonBounds.Width / 2;
						}
						else
						{
							mouseDownOffset = e.X - volumeButtonBounds.X - 1;
						}
						volumeJump = true;
					}
					else if(lyricsPanel.SliderBounds.Contains(e.Location) && IsLyricsPanelVisible)
					{
						if(e.Y < lyricsPanel.SliderBounds.Y)
						{
							SetLyricsOffset(-lyricsPanel.AutoScrollHeight);
						}
						else if(e.Y >= lyricsPanel.SliderBounds.Bottom)
						{
							SetLyricsOffset(lyricsPanel.AutoScrollHeight);
						}
						else if(e.Y >= lyricsPanel.SliderBounds.Y + lyricsPanel.SliderY)
						{
							if(e.Y <= lyricsPanel.SliderBounds.Y + lyricsPanel.SliderY + lyricsPanel.SliderHeight)
							{
								lyricsPanel.ScrollbarJump = true;
								lyricsPanel.ScrollMousePos = e.Location;
							}
						}
					}
					else if(artistInfoPanel.SliderBounds.Contains(e.Location) && IsArtistInfoPanelVisible)
					{
						if(e.Y < artistInfoPanel.SliderBounds.Y)
						{
							SetArtistInfoOffset(-artistInfoPanel.AutoScrollHeight);
						}
						else if(e.Y >= artistInfoPanel.SliderBounds.Bottom)
						{
							SetArtistInfoOffset(artistInfoPanel.AutoScrollHeight);
						}
						else if(e.Y >= artistInfoPanel.SliderBounds.Y + artistInfoPanel.SliderY)
						{
							if(e.Y <= artistInfoPanel.SliderBounds.Y + artistInfoPanel.SliderY + artistInfoPanel.SliderHeight)
							{
								artistInfoPanel.ScrollbarJump = true;
								artistInfoPanel.ScrollMousePos = e.Location;
							}
						}
					}
					else if(sliderBounds.Contains(e.Location) && IsTracksListPanelVisible)
					{
						if(e.Y < tracksPanel.SliderBounds.Y)
						{
							SetTracksListOffset(-tracksPanel.AutoScrollHeight);
						}
						else if(e.Y >= tracksPanel.SliderBounds.Bottom)
						{
							SetTracksListOffset(tracksPanel.AutoScrollHeight);
						}
						else if(e.Y >= tracksPanel.SliderBounds.Y + tracksPanel.SliderY)
						{
							if(e.Y <= tracksPanel.SliderBounds.Y + tracksPanel.SliderY + tracksPanel.SliderHeight)
							{
								tracksPanel.ScrollbarJump = true;
								tracksPanel.ScrollMousePos = e.Location;
							}
						}
					}
					else if(trackRatingBounds.Contains(e.Location))
					{
						// Clicks within 8 pixels of the left edge clear the rating. Otherwise the
						// value moves in half steps: with trackRatingStarSize 16, an offset of 9
						// gives 0.5 + trunc(1/16*2)/2 = 0.5, and an offset of 20 gives 0.5 +
						// trunc(12/16*2)/2 = 1.0, written as "1.0".
						int ratingOffset = e.Location.X - trackRatingBounds.X;
						if(ratingOffset <= 8)
						{
							mbApiInterface.Library_SetFileTag.Invoke(lastUrl, MetaDataType.Rating, "");
						}
						else
						{
							double val = 0.5 + Math.Truncate((ratingOffset - 8) / (double)trackRatingStarSize * 2) / 2;
							mbApiInterface.Library_SetFileTag.Invoke(lastUrl, MetaDataType.Rating, val.ToString("0.0"));
						}
						// Tags are committed to the file and panels refreshed before the track
						// info is invalidated, so the repaint shows the stored value.
						mbApiInterface.Library_CommitTagsToFile.Invoke(lastUrl);
						mbApiInterface.MB_RefreshPanels.Invoke();
						InvalidateTrackInfo(lastUrl);
					}
					else if(loveRatingBounds.Contains(e.Location))
					{
						// A case-sensitive match of the now-playing love tag against "L" writes
						// "lfm"; any other value, including an empty one, writes "Llfm". The
						// result goes to lastUrl.
						string value = StringType.StrCmp(mbApiInterface.NowPlaying_GetFileTag.Invoke(MetaDataType.RatingLove), "L", false) == 0 ? "lfm" : "Llfm";
						mbApiInterface.Library_SetFileTag.Invoke(lastUrl, MetaDataType.RatingLove, value);
						mbApiInterface.MB_RefreshPanels.Invoke();
						Invalidate(loveRatingBounds);
					}
					else if(functionDefinition != null)
					{
						ExecuteClickFunction(functionDefinition, offset);
					}
					else if(autoHideFunction.Action != 0)
					{
						// Triggers with an auto-switch interval flip their own AutoSwitchActive
						// flag. The panel-wide autoSwitchActive is then rebuilt as "any trigger
						// active", and the visible triggers are repainted only when that summary
						// changes.
						if(autoHideFunction.AutoSwitchInterval > 0)
						{
							autoHideFunction.AutoSwitchActive = !autoHideFunction.AutoSwitchActive;
							
							bool wasActive = autoSwitchActive;
							
							autoSwitchActive = false;
							for(int i = autoHideClickToOpen.Count - 1; i >= 0; i--)
							{
								if(autoHideClickToOpen[i].OnClick.AutoSwitchActive)
								{
									autoSwitchActive = true;
									break;
								}
							}
							
							if(autoSwitchActive != wasActive)
							{
								InvalidateVisibleTrigger(new VisibleTriggerType[]
								{
									VisibleTriggerType.AutoSwitchOn,
									VisibleTriggerType.AutoSwitchOff
								});
							}
						}
						else
						{
							// Other triggers step ActionIndex round-robin through Actions; with
							// three actions it goes 0, 1, 2, 0. The panel is toggled after the
							// step.
							if(autoHideFunction.ActionIndex == autoHideFunction.Actions.Length - 1)
							{
								autoHideFunction.ActionIndex = 0;
							}
							else
							{
								autoHideFunction.ActionIndex++;
							}
							ToggleAutoHidePanel(autoHideFunction);
						}
					}
					else
					{
						// Reached only when no earlier hit test matched. It handles the close and
						// pin buttons of open auto-hide panels, then highlighted icons and track
						// lists.
						bool layoutChanged = false;
						for(int i = 0; i < autoHideElements.Count; i++)
						{
							Element element = autoHideElements[i];
							
							if(element.AutoHide.Active)
							{
								if(element.AutoHideCloseButtonBounds.Contains(e.Location))
								{
									// The other open panel is looked up before this one is closed.
									// It is re-pinned only if it opens on lyrics and lyrics text
									// exists; otherwise the picture adjustment is reset.
									Element otherOpenedAutoHideElement = GetOtherOpenedAutoHideElement(element, false);
									element.AutoHide.Floating = false;
									element.AutoHide.Pinned = false;
									element.AutoHide.UserPinned = false;
									element.AutoHide.Active = false;
									// defaultUserPinnedGroups holds positions in autoHideElements,
									// so it stays in step with that list's order.
									defaultUserPinnedGroups.Remove(i);
									if(otherOpenedAutoHideElement != null && otherOpenedAutoHideElement.AutoHide.OpenOnLyrics && lyricsPanel.HasText)
									{
										otherOpenedAutoHideElement.AutoHide.Pinned = true;
										otherOpenedAutoHideElement.AutoHide.Active = true;
									}
									else
									{
										autoHidePictureAdjustment = Rectangle.Empty;
									}
									layoutChanged = true;
								}
								else if(!element.AutoHide.UserPinned && element.AutoHideUserPinButtonBounds.Contains(e.Location))
								{
									element.AutoHide.Pinned = true;
									element.AutoHide.UserPinned = true;
									element.AutoHide.Active = true;
									
									if(!defaultUserPinnedGroups.Contains(i))
									{
										defaultUserPinnedGroups.Add(i);
									}
									
									// A zero-width adjustment means the pinned element does not
									// resize the picture, so the adjustment falls back to empty.
									if(element.AutoHidePinnedBoundsAdjustment.Width == 0)
									{
										autoHidePictureAdjustment = Rectangle.Empty;
									}
									else
									{
										autoHidePictureAdjustment = element.AutoHidePinnedBoundsAdjustment;
									}
									layoutChanged = true;
								}
							}
						}
						
						for(int i = 0; i < elements.Length; i++)
						{
							Element element = elements[i];
							
							if(element.Id == TheatrePanel.ElementType.Icon)
							{
								if(element.IsHighlighted && IsButtonEnabled(element.OnClick.Action))
								{
									ExecuteClickFunction(element.OnClick, element.ListIndex);
								}
							}
							else if(element.Id >= TheatrePanel.ElementType.TrackList && element.Id <= TheatrePanel.ElementType.TrackList + 1)
							{
								int highlightIndex = element.TrackList.HighlightIndex;
								if(highlightIndex != -1)
								{
									if(highlightIndex < playlistTracks.Count)
									{
										string highlightedUrl = playlistTracks[highlightIndex][0];
										
										// A highlighted row inside the top RowMargin reloads the
										// list window up to 16 tracks earlier, never below 0. The
										// highlighted URL is then found again by ordinal
										// comparison of column 0, so the row that plays is the one
										// the user saw.
										if(highlightIndex < element.TrackList.RowMargin)
										{
											if(playlistTrackStartIndex > 0)
											{
												SetCurrentNowPlayingList((playlistTrackStartIndex < 16) ? 0 : (playlistTrackStartIndex - 16), false, false);
												for(int j = 0; j < playlistTracks.Count; j++)
												{
													if(string.Compare(playlistTracks[j][0], highlightedUrl, StringComparison.Ordinal) == 0)
													{
														highlightIndex = j;
														break;
													}
												}
											}
										}
										else if(highlightIndex >= playlistTracks.Count - element.TrackList.RowMargin)
										{
											int nextIndex = mbApiInterface.NowPlayingList_GetNextIndex.Invoke(int.MaxValue);
											if(playlistTrackEndIndex < nextIndex)
											{
												SetCurrentNowPlayingList((playlistTrackEndIndex < 16) ? 0 : (playlistTrackEndIndex - 16), false, false);
												for(int j = 0; j < playlistTracks.Count; j++)
												{
													if(string.Compare(playlistTracks[j][0], highlightedUrl, StringComparison.Ordinal) == 0)
													{
														highlightIndex = j;
														break;
													}
												}
											}
										}
										mbApiInterface.NowPlayingList_PlayNow.Invoke(playlistTracks[highlightIndex][0]);
									}
								}
							}
						}
						// Pin or close changes need a relayout, new album info and a new
						// background before the full repaint.
						if(layoutChanged)
						{
							PerformElementLayout(false);
							SetCurrentAlbumInfo();
							SetBackgroundImage(false);
							Invalidate();
						}
					}

					// Kept for the mouse-move and idle logic that reads these fields.
					lastMousePosition = e.Location;
					lastMouseMoveTime = DateTime.UtcNow.Ticks;
				}
			}
			
			/// <summary>
			/// Opens or closes every auto-hide element that the trigger targets, and closes panels
			/// that would clash with it. A TargetId of 0 matches all elements; otherwise it must
			/// equal the case-insensitive ordinal hash of the element name. Only the auto-hide and
			/// floating toggle actions do anything.
			/// </summary>
			private void ToggleAutoHidePanel(FunctionDefinition autoHideFunction)
			{
				bool layoutChanged = false;
				for(int i = 0; i < autoHideElements.Count; i++)
				{
					Element element = autoHideElements[i];
					if(autoHideFunction.Action == FunctionId.ToggleAutoHidePanel || autoHideFunction.Action == FunctionId.ToggleFloatingPanel)
					{
						if(autoHideFunction.TargetId == 0 || autoHideFunction.TargetId == StringComparer.OrdinalIgnoreCase.GetHashCode(element.Name))
						{
							Rectangle bounds = Rectangle.Empty;
							// Closing a pinned element: a non-floating toggle first hands the
							// space to another open element that opens on lyrics, when lyrics text
							// exists, and takes over that element's picture adjustment.
							if(element.AutoHide.Pinned)
							{
								if(autoHideFunction.Action != FunctionId.ToggleFloatingPanel)
								{
									Element otherOpenedAutoHideElement = GetOtherOpenedAutoHideElement(element, false);
									if(otherOpenedAutoHideElement != null && otherOpenedAutoHideElement.AutoHide.OpenOnLyrics && lyricsPanel.HasText)
									{
										otherOpenedAutoHideElement.AutoHide.Pinned = true;
										otherOpenedAutoHideElement.AutoHide.Active = true;
										if(otherOpenedAutoHideElement.AutoHidePinnedBoundsAdjustment.Width != 0)
										{
											bounds = otherOpenedAutoHideElement.AutoHidePinnedBoundsAdjustment;
										}
									}
								}
								element.AutoHide.Floating = false;
								element.AutoHide.Pinned = false;
								element.AutoHide.UserPinned = false;
								element.AutoHide.Active = false;
							}
							else
							{
								// Opening a floating panel closes other active floating panels
								// whose bounds, each grown by one pixel, overlap it, so panels
								// that only touch edges also count.
								if(autoHideFunction.Action == FunctionId.ToggleFloatingPanel)
								{
									for(int j = 0; j < autoHideElements.Count; j++)
									{
										if(j != i)
										{
											Element otherElement = autoHideElements[j];
											
											if(otherElement.AutoHide.Active && otherElement.AutoHide.Floating)
											{
												if(Rectangle.Inflate(otherElement.Bounds, 1, 1).IntersectsWith(Rectangle.Inflate(element.Bounds, 1, 1)))
												{
													otherElement.AutoHide.Floating = false;
													otherElement.AutoHide.Pinned = false;
													otherElement.AutoHide.Active = false;
													otherElement.AutoHide.UserPinned = false;
												}
											}
										}
									}
								}
								else
								{
									// Opening a docked panel closes the other open panel that
									// GetOtherOpenedAutoHideElement returns when called with true.
									Element otherOpenedAutoHideElement = GetOtherOpenedAutoHideElement(element, true);
									if(otherOpenedAutoHideElement != null)
									{
										otherOpenedAutoHideElement.AutoHide.Floating = false;
										otherOpenedAutoHideElement.AutoHide.Pinned = false;
										otherOpenedAutoHideElement.AutoHide.Active = false;
										otherOpenedAutoHideElement.AutoHide.UserPinned = false;
									}
								}
								element.AutoHide.Floating = (autoHideFunction.Action == FunctionId.ToggleFloatingPanel);
								element.AutoHide.Pinned = true;
								element.AutoHide.UserPinned = true;
								element.AutoHide.Active = true;
								LoadDependentAutoHideElements(element);
								if(element.AutoHidePinnedBoundsAdjustment.Width != 0)
								{
									bounds = element.AutoHidePinnedBoundsAdjustment;
								}
							}
							// bounds stays empty unless the element being opened or re-pinned has
							// a non-zero-width adjustment, so closing with no hand-over clears the
							// picture adjustment.
							if(autoHidePictureAdjustment != bounds)
							{
								autoHidePictureAdjustment = bounds;
							}
							layoutChanged = true;
						}
					}
				}
				if(layoutChanged)
				{
					PerformElementLayout(false);
					
					// When relayout leaves no active picture gallery, a running gallery download
					// is aborted and its cache file deleted. A failed delete is recorded and
					// cleared through ProjectData, so it never reaches the caller.
					if(GetActiveElement(TheatrePanel.ElementType.PictureGallery) == null && galleryRetrievalThread != null && galleryRetrievalThread.IsAlive)
					{
						galleryRetrievalThread.Abort();
						galleryRetrievalThread = null;
						if(galleryPictureCacheUrl != null)
						{
							try
							{
								File.Delete(galleryPictureCacheUrl);
							}
							catch(Exception ex)
							{
								ProjectData.SetProjectError(ex);
								ProjectData.ClearProjectError();
							}
							galleryPictureCacheUrl = null;
						}
					}

					SetCurrentAlbumInfo();
					SetNextPlayingList();
					SetBackgroundImage(false);
					Invalidate();
				}
			}
			
			/// <summary>
			/// Maps a click action to one player API call; actions not listed are ignored. offset
			/// is the item index from the click bound or element and only matters for PlayNow.
			/// </summary>
			private void ExecuteClickFunction(FunctionDefinition onClick, int offset)
			{
				switch(onClick.Action)
				{
					case FunctionId.OpenNowPlayingAssistant:
						{
							mbApiInterface.MB_ShowNowPlayingAssistant.Invoke();
							break;
						}
					case FunctionId.PlayNow:
						{
							// With offset 0 a playing track is stopped before PlayPause is sent.
							// Any other offset plays the now-playing list entry the player returns
							// for GetNextIndex(offset), and is skipped when it has no URL.
							if(offset == 0)
							{
								if(mbApiInterface.Player_GetPlayState.Invoke() == PlayState.Playing)
								{
									mbApiInterface.Player_Stop.Invoke();
								}
								mbApiInterface.Player_PlayPause.Invoke();
							}
							else
							{
								string text = mbApiInterface.NowPlayingList_GetListFileUrl.Invoke(mbApiInterface.NowPlayingList_GetNextIndex.Invoke(offset));
								if(text != null)
								{
									mbApiInterface.NowPlayingList_PlayNow.Invoke(text);
								}
							}
							break;
						}
					case FunctionId.PlayPause:
						{
							mbApiInterface.Player_PlayPause.Invoke();
							break;
						}
					case FunctionId.PlayPreviousTrack:
						{
							mbApiInterface.Player_PlayPreviousTrack.Invoke();
							break;
						}
					case FunctionId.PlayPreviousAlbum:
						{
							// Album skipping is called only when the reported player version is
							// above v3_0.
							if(mbApiInterface.MusicBeeVersion > MusicBeeVersion.v3_0)
							{
								mbApiInterface.Player_PlayPreviousAlbum.Invoke();
							}
							break;
						}
					case FunctionId.PlayNextTrack:
						{
							mbApiInterface.Player_PlayNextTrack.Invoke();
							break;
						}
					case FunctionId.PlayNextAlbum:
						{
							if(mbApiInterface.MusicBeeVersion > MusicBeeVersion.v3_0)
							{
								mbApiInterface.Player_PlayNextAlbum.Invoke();
							}
							break;
						}
					case FunctionId.PlayStop:
						{
							mbApiInterface.Player_Stop.Invoke();
							break;
						}
					case FunctionId.VolumeToggleMute:
						{
							mbApiInterface.Player_SetMute.Invoke(!mbApiInterface.Player_GetMute.Invoke());
							break;
						}
					case FunctionId.VolumeUp:
						{
							// Volume moves in 0.02 steps and is clamped: 0.5 becomes 0.52, and
							// anything above 0.98 becomes 1.
							float volume = mbApiInterface.Player_GetVolume.Invoke();
							if(volume > 0.98f)
							{
								volume = 1f;
							}
							else
							{
								volume += 0.02f;
							}
							mbApiInterface.Player_SetVolume.Invoke(volume);
							break;
						}
					case FunctionId.VolumeDown:
						{
							float volume = mbApiInterface.Player_GetVolume.Invoke();
							// Mirror of VolumeUp: 0.01 goes to 0 instead of below it.
							if(volume < 0.02f)
							{
								volume = 0f;
							}
							else
							{
								volume -= 0.02f;
							}
							mbApiInterface.Player_SetVolume.Invoke(volume);
							break;
						}
					case FunctionId.ShuffleToggle:
						{
							mbApiInterface.Player_SetShuffle.Invoke(!mbApiInterface.Player_GetShuffle.Invoke());
							break;
						}
					case FunctionId.RepeatToggle:
						{
							// Only All switches to None; every other repeat mode, not just None,
							// switches to All.
							mbApiInterface.Player_SetRepeat.Invoke(mbApiInterface.Player_GetRepeat.Invoke() == RepeatMode.All ? RepeatMode.None : RepeatMode.All);
							break;
						}
					case FunctionId.StopAutoSwitch:
						{
							// Clears every auto-switch flag. Visible triggers are repainted only
							// if the panel-wide flag was on.
							for(int i = autoSwitchFunctions.Count - 1; i >= 0; i--)
							{
								if(autoSwitchFunctions[i].AutoSwitchActive)
								{
									autoSwitchFunctions[i].AutoSwitchActive = false;
								}
							}
							if(autoSwitchActive)
							{
								autoSwitchActive = false;
								InvalidateVisibleTrigger(new VisibleTriggerType[]
								{
									VisibleTriggerType.AutoSwitchOn,
									VisibleTriggerType.AutoSwitchOff
								});
							}
							break;
						}
					case FunctionId.CloseWindow:
						{
							CloseTheatreMode(true);
							break;
						}
				}
			}
			
			/// <summary>
			/// Ends drags started in OnMouseDown. It runs whether or not the panel is stand-alone,
			/// but not while the plugin or panel is closing.
			/// </summary>
			protected override void OnMouseUp(MouseEventArgs e)
			{
				if(!isPluginClosing && !isPanelClosing)
				{
					Element[] elements = activeElements;
					// Every text panel's drag flag is cleared, because OnMouseDown can set it next
					// to another drag.
					for(int i = elements.Length - 1; i >= 0; i--)
					{
						Element element = elements[i];
						ScrollablePanel textMultiLinePanel = element.TextMultiLinePanel;
						if(textMultiLinePanel != null)
						{
							textMultiLinePanel.ScrollbarJump = false;
						}
					}

					if(progressBarJump)
					{
						progressBarJump = false;
						// The sound graph is redrawn from scratch after a seek drag, then playback
						// resumes if it was playing before the drag.
						if(soundGraph != null)
						{
							DrawInitialSoundGraph(soundGraph);
							Invalidate(soundGraphBounds);
						}
						if(progressBarPreJumpState == PlayState.Playing)
						{
							mbApiInterface.Player_PlayPause.Invoke();
						}
					}
					else
					{
						if(volumeJump)
						{
							volumeJump = false;
							// The final volume is applied from the release point. OnMouseDown
							// starts at most one of these drags, so only the first flag found is
							// cleared.
							SetVolumeFromPoint(e.Location);
						}
						else if(lyricsPanel.ScrollbarJump)
						{
							lyricsPanel.ScrollbarJump = false;
						}
						else if(tracksPanel.ScrollbarJump)
						{
							tracksPanel.ScrollbarJump = false;
						}
						else if(artistInfoPanel.ScrollbarJump)
						{
							artistInfoPanel.ScrollbarJump = false;
						}
					}
				}
			}
			
			/// <summary>
			/// Outside stand-alone mode any click just closes the windows.
			/// </summary>
			protected override void OnMouseClick(MouseEventArgs e)
			{
				if(isStandAlonePanel)
				{
					if(prevTrackBounds.Contains(e.Location))
					{
						mbApiInterface.Player_PlayPreviousTrack.Invoke();
					}
					else if(playPauseBounds.Contains(e.Location))
					{
						mbApiInterface.Player_PlayPause.Invoke();
					}
					else if(nextTrackBounds.Contains(e.Location))
					{
						mbApiInterface.Player_PlayNextTrack.Invoke();
					}
					else if(playerMenuButtonBounds.Contains(e.Location))
					{
						ShowPlayerMenu(e.Location);
					}
					else if(volumeSpeakerBounds.Contains(e.Location))
					{
						mbApiInterface.Player_SetMute.Invoke(!mbApiInterface.Player_GetMute.Invoke());
					}
					else if(soundGraph != null && soundGraphBounds.Contains(e.Location) && mbApiInterface.Player_GetPlayState.Invoke() != PlayState.Stopped)
					{
						int position = mbApiInterface.Player_GetPosition.Invoke();
						// Seeks to the click's fraction of the graph width: 100 pixels into a
						// 400-pixel graph with durationMs 200000 gives 50000 ms. The position is
						// read back because the player may place it differently.
						mbApiInterface.Player_SetPosition.Invoke((int)Math.Round((e.X - soundGraphBounds.X) / (double)soundGraphBounds.Width * durationMs));
						int newPosition = mbApiInterface.Player_GetPosition.Invoke();
						// After a backward seek the sound graph is drawn from its initial state,
						// since the part already drawn is ahead of the new position.
						if(newPosition < position)
						{
							DrawInitialSoundGraph(soundGraph);
							Invalidate(soundGraphBounds);
						}
						SetProgressPosition(newPosition, newPosition / (double)durationMs);
					}
					lastMouseMoveTime = DateTime.UtcNow.Ticks;
				}
				else
				{
					CloseWindows();
				}
			}
			
			/// <summary>
			/// Not limited to stand-alone mode. Only an element with the OpenNowPlayingAssistant
			/// double-click action is handled, checked from the end of activeElements; any other
			/// double-click toggles full screen unless it lands on the lyrics slider.
			/// </summary>
			protected override void OnMouseDoubleClick(MouseEventArgs e)
			{
				Element[] elements = activeElements;
				for(int i = elements.Length - 1; i >= 0; i--)
				{
					Element element = elements[i];
					if(element.OnDoubleClick.Action != 0 && element.Bounds.Contains(e.Location))
					{
						if(element.OnDoubleClick.Action == FunctionId.OpenNowPlayingAssistant)
						{
							mbApiInterface.MB_ShowNowPlayingAssistant.Invoke();
							return;
						}
					}
				}
				if(!lyricsPanel.SliderBounds.Contains(e.Location))
				{
					ToggleFullScreen();
				}
			}
			
			protected override void OnMouseWheel(MouseEventArgs e)
			{
				if(isStandAlonePanel)
				{
					if(lyricsPanel.Bounds.Contains(e.Location) && IsLyricsPanelVisible)
					{
						// A negative Delta scrolls the content forward by SliderIncrement. The
						// checks are not exclusive, so overlapping visible panels all scroll.
						SetLyricsOffset((e.Delta < 0) ? lyricsPanel.SliderIncrement : (-lyricsPanel.SliderIncrement));
					}
					if(artistInfoPanel.Bounds.Contains(e.Location) && IsArtistInfoPanelVisible)
					{
						SetArtistInfoOffset((e.Delta < 0) ? artistInfoPanel.SliderIncrement : (-artistInfoPanel.SliderIncrement));
					}
					if(tracksPanel.Bounds.Contains(e.Location) && IsTracksListPanelVisible)
					{
						SetTracksListOffset((e.Delta < 0) ? tracksPanel.SliderIncrement : (-tracksPanel.SliderIncrement));
					}
				}
			}

			private bool isPanelClosing;

			private bool isStandAlonePanel;

			/// <summary>
			/// URL of the track whose rating and love tags are written and whose track info is
			/// invalidated.
			/// </summary>
			private string lastUrl;

			/// <summary>
			/// Current window of now-playing rows; column 0 of each row is the URL passed to
			/// PlayNow.
			/// </summary>
			private List<string[]> playlistTracks;

			/// <summary>
			/// Start of the loaded window in the now-playing list; shifted down 16 when a click
			/// lands in the top margin.
			/// </summary>
			private int playlistTrackStartIndex;

			private int playlistTrackEndIndex;

			private bool progressBarJump;

			/// <summary>
			/// Play state captured before a progress drag paused playback.
			/// </summary>
			private PlayState progressBarPreJumpState;

			/// <summary>
			/// Pointer distance inside the progress or volume button, kept from mouse down for the
			/// drag that follows.
			/// </summary>
			private int mouseDownOffset;

			private Rectangle progressButtonBounds;

			private readonly ScrollablePanel artistInfoPanel;

			private string galleryPictureCacheUrl;

			private Thread galleryRetrievalThread;

			private readonly ScrollablePanel lyricsPanel;

			private readonly ScrollablePanel tracksPanel;

			private Bitmap soundGraph;

			private Rectangle prevTrackBounds;

			private Rectangle playPauseBounds;

			private Rectangle nextTrackBounds;

			private Rectangle playerMenuButtonBounds;

			private Rectangle volumeSpeakerBounds;

			private Rectangle volumeSliderBounds;

			private Rectangle volumeButtonBounds;

			private bool volumeJump;

			private Element[] activeElements;

			private int durationMs;

			private Rectangle soundGraphBounds;

			private List<Element> autoHideElements;

			/// <summary>
			/// Picture resize taken from the pinned auto-hide element; Rectangle.Empty when none
			/// applies.
			/// </summary>
			private Rectangle autoHidePictureAdjustment;

			/// <summary>
			/// Trigger areas that open or cycle auto-hide panels, searched from the end on each
			/// click.
			/// </summary>
			private List<TheatrePanel.BoundedClickFunction> autoHideClickToOpen;

			private List<FunctionDefinition> autoSwitchFunctions;

			/// <summary>
			/// True while at least one trigger in autoHideClickToOpen has AutoSwitchActive set; it
			/// drives the AutoSwitchOn and AutoSwitchOff triggers.
			/// </summary>
			private bool autoSwitchActive;

			private List<TheatrePanel.BoundedClickFunction> clickFunctionList;

			private Rectangle trackRatingBounds;

			/// <summary>
			/// Width of one rating star in pixels; each half of it is one 0.5 rating step.
			/// </summary>
			private int trackRatingStarSize;

			/// <summary>
			/// Hit area of the love toggle; only this rectangle is repainted after it is clicked.
			/// </summary>
			private Rectangle loveRatingBounds;
			
			private Dictionary<string, char> characterMap;

			private Dictionary<string, Bitmap> bitmapCache;
		}

	}
}
