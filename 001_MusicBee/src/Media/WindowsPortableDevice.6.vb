' Holds the Windows Portable Devices property keys that the WindowsPortableDevice storage class
' uses to read and write values on a device. These cover client identity, device details, storage,
' events, objects, media and music tags, resources and commands. Each key pairs a format GUID
' (fmtid) with a property id (pid), and the device matches on both fields together. Keys in the
' same family share one fmtid and differ only by pid. Every key is filled once in a shared
' constructor, and .NET runs that constructor before any field is first read, so callers never see
' an unset key.
Imports PortableDeviceApiLib

Namespace Media

   Partial Friend Class WindowsPortableDevice
      Inherits Storage

      ''' <summary>
      ''' The class is private and nested, so only WindowsPortableDevice code can read these keys.
      ''' It holds no instance state. Its only members are shared fields and the shared constructor
      ''' that fills them.
      ''' </summary>
      Private Class PortableDeviceKeys

         ''' <summary>
         ''' Each field is a _tagpropertykey structure from the interop library. Because it is
         ''' Shared ReadOnly, its fmtid and pid can only be set inside the shared constructor below.
         ''' Assigning a member of one of these fields anywhere else is a compile error, so a new
         ''' key needs both a declaration here and an assignment pair in Sub New.
         ''' </summary>
         Public Shared ReadOnly WPD_CLIENT_NAME As _tagpropertykey
         Public Shared ReadOnly WPD_CLIENT_MAJOR_VERSION As _tagpropertykey
         Public Shared ReadOnly WPD_CLIENT_MINOR_VERSION As _tagpropertykey
         Public Shared ReadOnly WPD_CLIENT_REVISION As _tagpropertykey
         Public Shared ReadOnly WPD_DEVICE_POWER_SOURCE As _tagpropertykey
         Public Shared ReadOnly WPD_DEVICE_POWER_LEVEL As _tagpropertykey
         Public Shared ReadOnly WPD_DEVICE_MANUFACTURER As _tagpropertykey
         Public Shared ReadOnly WPD_DEVICE_MODEL As _tagpropertykey
         Public Shared ReadOnly WPD_DEVICE_SERIAL_NUMBER As _tagpropertykey
         Public Shared ReadOnly WPD_DEVICE_FIRMWARE_VERSION As _tagpropertykey
         Public Shared ReadOnly WPD_STORAGE_TYPE As _tagpropertykey
         Public Shared ReadOnly WPD_STORAGE_CAPACITY As _tagpropertykey
         Public Shared ReadOnly WPD_STORAGE_FREE_SPACE_IN_BYTES As _tagpropertykey
         ''' <summary>
         ''' These two keys name parameters that arrive with a device event, not properties stored
         ''' on an object. They share one fmtid and are told apart only by pid: 3 for the event id
         ''' and 2 for the PnP device id.
         ''' </summary>
         Public Shared ReadOnly WPD_EVENT_PARAMETER_EVENT_ID As _tagpropertykey
         Public Shared ReadOnly WPD_EVENT_PARAMETER_PNP_DEVICE_ID As _tagpropertykey
         Public Shared ReadOnly WPD_OBJECT_ID As _tagpropertykey
         Public Shared ReadOnly WPD_OBJECT_PARENT_ID As _tagpropertykey
         Public Shared ReadOnly WPD_OBJECT_NAME As _tagpropertykey
         Public Shared ReadOnly WPD_OBJECT_PERSISTENT_UNIQUE_ID As _tagpropertykey
         Public Shared ReadOnly WPD_OBJECT_FORMAT As _tagpropertykey
         Public Shared ReadOnly WPD_OBJECT_CONTENT_TYPE As _tagpropertykey
         Public Shared ReadOnly WPD_OBJECT_SIZE As _tagpropertykey
         Public Shared ReadOnly WPD_OBJECT_ORIGINAL_FILE_NAME As _tagpropertykey
         Public Shared ReadOnly WPD_OBJECT_REFERENCES As _tagpropertykey
         Public Shared ReadOnly WPD_OBJECT_DATE_CREATED As _tagpropertykey
         Public Shared ReadOnly WPD_OBJECT_DATE_MODIFIED As _tagpropertykey
         ''' <summary>
         ''' This key is used as a command parameter, not as a stored object property. Its pid of
         ''' 1001 is much higher than the pids of the other keys, because pids only need to be
         ''' unique within their own fmtid.
         ''' </summary>
         Public Shared ReadOnly WPD_PROPERTY_OBJECT_RESOURCES_OBJECT_ID As _tagpropertykey
         Public Shared ReadOnly WPD_FUNCTIONAL_OBJECT_CATEGORY As _tagpropertykey
         Public Shared ReadOnly WPD_MEDIA_BITRATE_TYPE As _tagpropertykey
         Public Shared ReadOnly WPD_MEDIA_USE_COUNT As _tagpropertykey
         Public Shared ReadOnly WPD_MEDIA_SKIP_COUNT As _tagpropertykey
         Public Shared ReadOnly WPD_MEDIA_LAST_ACCESSED_TIME As _tagpropertykey
         Public Shared ReadOnly WPD_MEDIA_META_GENRE As _tagpropertykey
         Public Shared ReadOnly WPD_MEDIA_COMPOSER As _tagpropertykey
         Public Shared ReadOnly WPD_MEDIA_RELEASE_DATE As _tagpropertykey
         Public Shared ReadOnly WPD_MEDIA_SAMPLE_RATE As _tagpropertykey
         Public Shared ReadOnly WPD_MEDIA_STAR_RATING As _tagpropertykey
         Public Shared ReadOnly WPD_MEDIA_USER_EFFECTIVE_RATING As _tagpropertykey
         Public Shared ReadOnly WPD_MEDIA_TITLE As _tagpropertykey
         Public Shared ReadOnly WPD_MEDIA_DURATION As _tagpropertykey
         Public Shared ReadOnly WPD_MEDIA_WIDTH As _tagpropertykey
         Public Shared ReadOnly WPD_MEDIA_HEIGHT As _tagpropertykey
         Public Shared ReadOnly WPD_MEDIA_ARTIST As _tagpropertykey
         Public Shared ReadOnly WPD_MEDIA_ALBUM_ARTIST As _tagpropertykey
         Public Shared ReadOnly WPD_MEDIA_DESCRIPTION As _tagpropertykey
         Public Shared ReadOnly WPD_MEDIA_GENRE As _tagpropertykey
         Public Shared ReadOnly WPD_MEDIA_GUID As _tagpropertykey
         Public Shared ReadOnly WPD_MEDIA_SUB_DESCRIPTION As _tagpropertykey
         Public Shared ReadOnly WPD_MUSIC_ALBUM As _tagpropertykey
         Public Shared ReadOnly WPD_MUSIC_TRACK As _tagpropertykey
         Public Shared ReadOnly WPD_MUSIC_LYRICS As _tagpropertykey
         Public Shared ReadOnly WPD_MUSIC_MOOD As _tagpropertykey
         Public Shared ReadOnly WPD_AUDIO_BITRATE As _tagpropertykey
         Public Shared ReadOnly WPD_AUDIO_CHANNEL_COUNT As _tagpropertykey
         ''' <summary>
         ''' The default and album-art resource keys both have pid 0, so only their fmtid values
         ''' tell them apart. Copying one block to make the other without changing the GUID would
         ''' make both fields name the same resource.
         ''' </summary>
         Public Shared ReadOnly WPD_RESOURCE_DEFAULT As _tagpropertykey
         Public Shared ReadOnly WPD_RESOURCE_ALBUM_ART As _tagpropertykey
         ''' <summary>
         ''' This is a command key. The device receives it as a command identifier rather than
         ''' reading it as a property value.
         ''' </summary>
         Public Shared ReadOnly WPD_COMMAND_OBJECT_MANAGEMENT_MOVE_OBJECTS As _tagpropertykey
         ''' <summary>
         ''' The resource attribute keys describe a resource, such as its key, format or total size,
         ''' and are not properties of the object itself. They are assigned at the end of Sub New in
         ''' a different order from this declaration order, which has no effect because each
         ''' assignment stands alone.
         ''' </summary>
         Public Shared ReadOnly WPD_RESOURCE_ATTRIBUTE_RESOURCE_KEY As _tagpropertykey
         Public Shared ReadOnly WPD_RESOURCE_ATTRIBUTE_FORMAT As _tagpropertykey
         Public Shared ReadOnly WPD_RESOURCE_ATTRIBUTE_TOTAL_SIZE As _tagpropertykey

         ''' <summary>
         ''' Sets every field declared above, 60 keys in all, each with an fmtid line followed by a
         ''' pid line. The order of the pairs does not matter, because no key is built from another.
         ''' A field left out here would keep the default structure value (an empty GUID and pid 0)
         ''' and would never raise an error at startup.
         ''' </summary>
         Shared Sub New()
            ' The four client keys share this fmtid and use pids 2 to 5. A client key is matched
            ' only when both the fmtid and the pid agree. For example, WPD_CLIENT_NAME is this
            ' GUID with pid 2, and WPD_CLIENT_MAJOR_VERSION is the same GUID with pid 3.
            PortableDeviceKeys.WPD_CLIENT_NAME.fmtid = New Guid(541957900, 8850S, 16512S, 159, 66, 64, 102, 78, 112, 248, 89)
            PortableDeviceKeys.WPD_CLIENT_NAME.pid = 2

            PortableDeviceKeys.WPD_CLIENT_MAJOR_VERSION.fmtid = New Guid(541957900, 8850S, 16512S, 159, 66, 64, 102, 78, 112, 248, 89)
            PortableDeviceKeys.WPD_CLIENT_MAJOR_VERSION.pid = 3

            PortableDeviceKeys.WPD_CLIENT_MINOR_VERSION.fmtid = New Guid(541957900, 8850S, 16512S, 159, 66, 64, 102, 78, 112, 248, 89)
            PortableDeviceKeys.WPD_CLIENT_MINOR_VERSION.pid = 4

            PortableDeviceKeys.WPD_CLIENT_REVISION.fmtid = New Guid(541957900, 8850S, 16512S, 159, 66, 64, 102, 78, 112, 248, 89)
            PortableDeviceKeys.WPD_CLIENT_REVISION.pid = 5

            ' The device-information family starts here. The Guid constructor's second and third
            ' arguments are signed 16-bit values, so a group whose top bit is set is written as a
            ' negative Short literal, like -6589S. That value describes the same GUID bits as the
            ' unsigned form. Pids in this group are assigned out of order (5, 4, 7, 8, 9, 3), so
            ' each one has to be checked individually rather than assumed to increase.
            PortableDeviceKeys.WPD_DEVICE_POWER_SOURCE.fmtid = New Guid(651466650, -6589S, 17958S, 158, 43, 115, 109, 192, 201, 47, 220)
            PortableDeviceKeys.WPD_DEVICE_POWER_SOURCE.pid = 5

            PortableDeviceKeys.WPD_DEVICE_POWER_LEVEL.fmtid = New Guid(651466650, -6589S, 17958S, 158, 43, 115, 109, 192, 201, 47, 220)
            PortableDeviceKeys.WPD_DEVICE_POWER_LEVEL.pid = 4

            PortableDeviceKeys.WPD_DEVICE_MANUFACTURER.fmtid = New Guid(651466650, -6589S, 17958S, 158, 43, 115, 109, 192, 201, 47, 220)
            PortableDeviceKeys.WPD_DEVICE_MANUFACTURER.pid = 7

            PortableDeviceKeys.WPD_DEVICE_MODEL.fmtid = New Guid(651466650, -6589S, 17958S, 158, 43, 115, 109, 192, 201, 47, 220)
            PortableDeviceKeys.WPD_DEVICE_MODEL.pid = 8

            PortableDeviceKeys.WPD_DEVICE_SERIAL_NUMBER.fmtid = New Guid(651466650, -6589S, 17958S, 158, 43, 115, 109, 192, 201, 47, 220)
            PortableDeviceKeys.WPD_DEVICE_SERIAL_NUMBER.pid = 9

            PortableDeviceKeys.WPD_DEVICE_FIRMWARE_VERSION.fmtid = New Guid(651466650, -6589S, 17958S, 158, 43, 115, 109, 192, 201, 47, 220)
            PortableDeviceKeys.WPD_DEVICE_FIRMWARE_VERSION.pid = 3

            ' The storage keys share one fmtid: capacity is pid 4 and free space is pid 5.
            ' WPD_STORAGE_TYPE also uses this fmtid with pid 2, but it is assigned further down
            ' after the event keys, so the storage family is split across the constructor.
            PortableDeviceKeys.WPD_STORAGE_CAPACITY.fmtid = New Guid(27460986, 29910S, 20096S, 190, 167, 220, 76, 33, 44, 229, 10)
            PortableDeviceKeys.WPD_STORAGE_CAPACITY.pid = 4

            PortableDeviceKeys.WPD_STORAGE_FREE_SPACE_IN_BYTES.fmtid = New Guid(27460986, 29910S, 20096S, 190, 167, 220, 76, 33, 44, 229, 10)
            PortableDeviceKeys.WPD_STORAGE_FREE_SPACE_IN_BYTES.pid = 5

            ' The event-parameter keys reuse pids 3 and 2. Those pids are also used by keys in
            ' other families. They do not clash because each family has a different fmtid.
            PortableDeviceKeys.WPD_EVENT_PARAMETER_EVENT_ID.fmtid = New Guid(363534675, -2025S, 20463S, 169, 33, 86, 118, 232, 56, 246, 224)
            PortableDeviceKeys.WPD_EVENT_PARAMETER_EVENT_ID.pid = 3

            PortableDeviceKeys.WPD_EVENT_PARAMETER_PNP_DEVICE_ID.fmtid = New Guid(363534675, -2025S, 20463S, 169, 33, 86, 118, 232, 56, 246, 224)
            PortableDeviceKeys.WPD_EVENT_PARAMETER_PNP_DEVICE_ID.pid = 2

            ' This assignment is out of its declared position but finishes the storage family
            ' begun above, using the same fmtid with pid 2.
            PortableDeviceKeys.WPD_STORAGE_TYPE.fmtid = New Guid(27460986, 29910S, 20096S, 190, 167, 220, 76, 33, 44, 229, 10)
            PortableDeviceKeys.WPD_STORAGE_TYPE.pid = 2

            ' The generic object keys share this fmtid. Their pids are not contiguous: they run 2
            ' to 7, then 11, 12, 14, 18 and 19. Adding a key here means taking its exact pid
            ' rather than the next free number.
            PortableDeviceKeys.WPD_OBJECT_ID.fmtid = New Guid(-278181619, 23768S, 17274S, 175, 252, 218, 139, 96, 238, 74, 60)
            PortableDeviceKeys.WPD_OBJECT_ID.pid = 2

            PortableDeviceKeys.WPD_OBJECT_PARENT_ID.fmtid = New Guid(-278181619, 23768S, 17274S, 175, 252, 218, 139, 96, 238, 74, 60)
            PortableDeviceKeys.WPD_OBJECT_PARENT_ID.pid = 3

            PortableDeviceKeys.WPD_OBJECT_NAME.fmtid = New Guid(-278181619, 23768S, 17274S, 175, 252, 218, 139, 96, 238, 74, 60)
            PortableDeviceKeys.WPD_OBJECT_NAME.pid = 4

            PortableDeviceKeys.WPD_OBJECT_PERSISTENT_UNIQUE_ID.fmtid = New Guid(-278181619, 23768S, 17274S, 175, 252, 218, 139, 96, 238, 74, 60)
            PortableDeviceKeys.WPD_OBJECT_PERSISTENT_UNIQUE_ID.pid = 5

            PortableDeviceKeys.WPD_OBJECT_FORMAT.fmtid = New Guid(-278181619, 23768S, 17274S, 175, 252, 218, 139, 96, 238, 74, 60)
            PortableDeviceKeys.WPD_OBJECT_FORMAT.pid = 6

            PortableDeviceKeys.WPD_OBJECT_CONTENT_TYPE.fmtid = New Guid(-278181619, 23768S, 17274S, 175, 252, 218, 139, 96, 238, 74, 60)
            PortableDeviceKeys.WPD_OBJECT_CONTENT_TYPE.pid = 7

            PortableDeviceKeys.WPD_OBJECT_SIZE.fmtid = New Guid(-278181619, 23768S, 17274S, 175, 252, 218, 139, 96, 238, 74, 60)
            PortableDeviceKeys.WPD_OBJECT_SIZE.pid = 11

            PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME.fmtid = New Guid(-278181619, 23768S, 17274S, 175, 252, 218, 139, 96, 238, 74, 60)
            PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME.pid = 12

            PortableDeviceKeys.WPD_OBJECT_REFERENCES.fmtid = New Guid(-278181619, 23768S, 17274S, 175, 252, 218, 139, 96, 238, 74, 60)
            PortableDeviceKeys.WPD_OBJECT_REFERENCES.pid = 14

            PortableDeviceKeys.WPD_OBJECT_DATE_CREATED.fmtid = New Guid(-278181619, 23768S, 17274S, 175, 252, 218, 139, 96, 238, 74, 60)
            PortableDeviceKeys.WPD_OBJECT_DATE_CREATED.pid = 18

            PortableDeviceKeys.WPD_OBJECT_DATE_MODIFIED.fmtid = New Guid(-278181619, 23768S, 17274S, 175, 252, 218, 139, 96, 238, 74, 60)
            PortableDeviceKeys.WPD_OBJECT_DATE_MODIFIED.pid = 19

            ' This key has its own fmtid, separate from the object-property family above, even
            ' though its name also refers to an object id.
            PortableDeviceKeys.WPD_PROPERTY_OBJECT_RESOURCES_OBJECT_ID.fmtid = New Guid(-1281183187, -23147S, 16648S, 190, 10, 252, 60, 150, 95, 61, 74)
            PortableDeviceKeys.WPD_PROPERTY_OBJECT_RESOURCES_OBJECT_ID.pid = 1001

            ' The functional-object category key has an fmtid of its own and pid 2, so it matches
            ' no other pid-2 key in this class.
            PortableDeviceKeys.WPD_FUNCTIONAL_OBJECT_CATEGORY.fmtid = New Guid(-1895486061, -21558S, 20421S, 165, 172, 176, 29, 244, 219, 229, 152)
            PortableDeviceKeys.WPD_FUNCTIONAL_OBJECT_CATEGORY.pid = 2

            ' The media-tag family is the largest group that shares one fmtid. Its pids run from 3
            ' up to 39 with gaps. For example, the title is this GUID with pid 18 and the duration
            ' is the same GUID with pid 19.
            PortableDeviceKeys.WPD_MEDIA_BITRATE_TYPE.fmtid = New Guid(785955333, 2771S, 17116S, 176, 208, 188, 149, 172, 57, 106, 200)
            PortableDeviceKeys.WPD_MEDIA_BITRATE_TYPE.pid = 3

            PortableDeviceKeys.WPD_MEDIA_USE_COUNT.fmtid = New Guid(785955333, 2771S, 17116S, 176, 208, 188, 149, 172, 57, 106, 200)
            PortableDeviceKeys.WPD_MEDIA_USE_COUNT.pid = 6

            PortableDeviceKeys.WPD_MEDIA_SKIP_COUNT.fmtid = New Guid(785955333, 2771S, 17116S, 176, 208, 188, 149, 172, 57, 106, 200)
            PortableDeviceKeys.WPD_MEDIA_SKIP_COUNT.pid = 7

            PortableDeviceKeys.WPD_MEDIA_LAST_ACCESSED_TIME.fmtid = New Guid(785955333, 2771S, 17116S, 176, 208, 188, 149, 172, 57, 106, 200)
            PortableDeviceKeys.WPD_MEDIA_LAST_ACCESSED_TIME.pid = 8

            PortableDeviceKeys.WPD_MEDIA_META_GENRE.fmtid = New Guid(785955333, 2771S, 17116S, 176, 208, 188, 149, 172, 57, 106, 200)
            PortableDeviceKeys.WPD_MEDIA_META_GENRE.pid = 10

            PortableDeviceKeys.WPD_MEDIA_COMPOSER.fmtid = New Guid(785955333, 2771S, 17116S, 176, 208, 188, 149, 172, 57, 106, 200)
            PortableDeviceKeys.WPD_MEDIA_COMPOSER.pid = 11

            PortableDeviceKeys.WPD_MEDIA_RELEASE_DATE.fmtid = New Guid(785955333, 2771S, 17116S, 176, 208, 188, 149, 172, 57, 106, 200)
            PortableDeviceKeys.WPD_MEDIA_RELEASE_DATE.pid = 14

            PortableDeviceKeys.WPD_MEDIA_SAMPLE_RATE.fmtid = New Guid(785955333, 2771S, 17116S, 176, 208, 188, 149, 172, 57, 106, 200)
            PortableDeviceKeys.WPD_MEDIA_SAMPLE_RATE.pid = 15

            PortableDeviceKeys.WPD_MEDIA_STAR_RATING.fmtid = New Guid(785955333, 2771S, 17116S, 176, 208, 188, 149, 172, 57, 106, 200)
            PortableDeviceKeys.WPD_MEDIA_STAR_RATING.pid = 16

            ' The star rating (pid 16) and the user effective rating (pid 17) are separate keys
            ' under the same fmtid, so reading one does not return the other's value.
            PortableDeviceKeys.WPD_MEDIA_USER_EFFECTIVE_RATING.fmtid = New Guid(785955333, 2771S, 17116S, 176, 208, 188, 149, 172, 57, 106, 200)
            PortableDeviceKeys.WPD_MEDIA_USER_EFFECTIVE_RATING.pid = 17

            PortableDeviceKeys.WPD_MEDIA_TITLE.fmtid = New Guid(785955333, 2771S, 17116S, 176, 208, 188, 149, 172, 57, 106, 200)
            PortableDeviceKeys.WPD_MEDIA_TITLE.pid = 18

            PortableDeviceKeys.WPD_MEDIA_DURATION.fmtid = New Guid(785955333, 2771S, 17116S, 176, 208, 188, 149, 172, 57, 106, 200)
            PortableDeviceKeys.WPD_MEDIA_DURATION.pid = 19

            PortableDeviceKeys.WPD_MEDIA_WIDTH.fmtid = New Guid(785955333, 2771S, 17116S, 176, 208, 188, 149, 172, 57, 106, 200)
            PortableDeviceKeys.WPD_MEDIA_WIDTH.pid = 22

            PortableDeviceKeys.WPD_MEDIA_HEIGHT.fmtid = New Guid(785955333, 2771S, 17116S, 176, 208, 188, 149, 172, 57, 106, 200)
            PortableDeviceKeys.WPD_MEDIA_HEIGHT.pid = 23

            PortableDeviceKeys.WPD_MEDIA_ARTIST.fmtid = New Guid(785955333, 2771S, 17116S, 176, 208, 188, 149, 172, 57, 106, 200)
            PortableDeviceKeys.WPD_MEDIA_ARTIST.pid = 24

            PortableDeviceKeys.WPD_MEDIA_ALBUM_ARTIST.fmtid = New Guid(785955333, 2771S, 17116S, 176, 208, 188, 149, 172, 57, 106, 200)
            PortableDeviceKeys.WPD_MEDIA_ALBUM_ARTIST.pid = 25

            PortableDeviceKeys.WPD_MEDIA_DESCRIPTION.fmtid = New Guid(785955333, 2771S, 17116S, 176, 208, 188, 149, 172, 57, 106, 200)
            PortableDeviceKeys.WPD_MEDIA_DESCRIPTION.pid = 31

            PortableDeviceKeys.WPD_MEDIA_GENRE.fmtid = New Guid(785955333, 2771S, 17116S, 176, 208, 188, 149, 172, 57, 106, 200)
            PortableDeviceKeys.WPD_MEDIA_GENRE.pid = 32

            PortableDeviceKeys.WPD_MEDIA_GUID.fmtid = New Guid(785955333, 2771S, 17116S, 176, 208, 188, 149, 172, 57, 106, 200)
            PortableDeviceKeys.WPD_MEDIA_GUID.pid = 38

            PortableDeviceKeys.WPD_MEDIA_SUB_DESCRIPTION.fmtid = New Guid(785955333, 2771S, 17116S, 176, 208, 188, 149, 172, 57, 106, 200)
            PortableDeviceKeys.WPD_MEDIA_SUB_DESCRIPTION.pid = 39

            ' The music-tag keys share this fmtid. Album is pid 3 and track is pid 4, while lyrics
            ' and mood jump to pids 6 and 8.
            PortableDeviceKeys.WPD_MUSIC_ALBUM.fmtid = New Guid(-1289423510, -9123S, 18149S, 182, 223, 210, 234, 65, 72, 136, 198)
            PortableDeviceKeys.WPD_MUSIC_ALBUM.pid = 3

            PortableDeviceKeys.WPD_MUSIC_TRACK.fmtid = New Guid(-1289423510, -9123S, 18149S, 182, 223, 210, 234, 65, 72, 136, 198)
            PortableDeviceKeys.WPD_MUSIC_TRACK.pid = 4

            PortableDeviceKeys.WPD_MUSIC_LYRICS.fmtid = New Guid(-1289423510, -9123S, 18149S, 182, 223, 210, 234, 65, 72, 136, 198)
            PortableDeviceKeys.WPD_MUSIC_LYRICS.pid = 6

            PortableDeviceKeys.WPD_MUSIC_MOOD.fmtid = New Guid(-1289423510, -9123S, 18149S, 182, 223, 210, 234, 65, 72, 136, 198)
            PortableDeviceKeys.WPD_MUSIC_MOOD.pid = 8

            ' The audio bitrate (pid 9) and channel count (pid 10) are assigned the same fmtid as
            ' the music-tag keys just above. They are therefore told apart from those keys by pid
            ' alone.
            PortableDeviceKeys.WPD_AUDIO_BITRATE.fmtid = New Guid(-1289423510, -9123S, 18149S, 182, 223, 210, 234, 65, 72, 136, 198)
            PortableDeviceKeys.WPD_AUDIO_BITRATE.pid = 9

            PortableDeviceKeys.WPD_AUDIO_CHANNEL_COUNT.fmtid = New Guid(-1289423510, -9123S, 18149S, 182, 223, 210, 234, 65, 72, 136, 198)
            PortableDeviceKeys.WPD_AUDIO_CHANNEL_COUNT.pid = 10

            ' The resource keys name a data stream on an object and not a metadata value. Both use
            ' pid 0, so this key and the album-art key that follows differ only in their fmtid.
            PortableDeviceKeys.WPD_RESOURCE_DEFAULT.fmtid = New Guid(-400655938, 13552S, 16831S, 181, 63, 241, 160, 106, 232, 120, 66)
            PortableDeviceKeys.WPD_RESOURCE_DEFAULT.pid = 0

            PortableDeviceKeys.WPD_RESOURCE_ALBUM_ART.fmtid = New Guid(-265641132, 8960S, 20013S, 161, 185, 59, 103, 48, 247, 250, 33)
            PortableDeviceKeys.WPD_RESOURCE_ALBUM_ART.pid = 0

            ' The move-objects command key has its own fmtid and pid 8. A command key is matched
            ' on its fmtid and pid together, just like a property key.
            PortableDeviceKeys.WPD_COMMAND_OBJECT_MANAGEMENT_MOVE_OBJECTS.fmtid = New Guid(-283229219, -22035S, 17217S, 139, 204, 24, 97, 146, 174, 160, 137)
            PortableDeviceKeys.WPD_COMMAND_OBJECT_MANAGEMENT_MOVE_OBJECTS.pid = 8

            ' The resource-attribute keys share this fmtid. Resource key is pid 9, total size is
            ' pid 2 and format is pid 8. These pids come from a different numbering than the media
            ' or object families, even where the numbers look alike.
            PortableDeviceKeys.WPD_RESOURCE_ATTRIBUTE_RESOURCE_KEY.fmtid = New Guid(515307012, -28040S, 17055S, 147, 204, 91, 184, 192, 102, 86, 182)
            PortableDeviceKeys.WPD_RESOURCE_ATTRIBUTE_RESOURCE_KEY.pid = 9

            PortableDeviceKeys.WPD_RESOURCE_ATTRIBUTE_TOTAL_SIZE.fmtid = New Guid(515307012, -28040S, 17055S, 147, 204, 91, 184, 192, 102, 86, 182)
            PortableDeviceKeys.WPD_RESOURCE_ATTRIBUTE_TOTAL_SIZE.pid = 2

            ' This is the last assignment in the shared constructor. Once it runs, every declared
            ' key holds a non-default fmtid and pid before any code outside this class can read
            ' one.
            PortableDeviceKeys.WPD_RESOURCE_ATTRIBUTE_FORMAT.fmtid = New Guid(515307012, -28040S, 17055S, 147, 204, 91, 184, 192, 102, 86, 182)
            PortableDeviceKeys.WPD_RESOURCE_ATTRIBUTE_FORMAT.pid = 8
         End Sub
      End Class


   End Class

End Namespace
